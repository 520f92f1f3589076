Imports System.Runtime.Serialization

Namespace RenleTro.Velvalin.Core

    ''' <summary>
    ''' Members after NoError are numbered upward by one in declaration order (Unknown = 1,
    ''' UnknownError = 2, and so on). Inserting a member therefore renumbers every later one,
    ''' including values already stored or sent as numbers. Only NoError counts as no error in
    ''' ErrorState.
    ''' </summary>
    Public Enum ErrorCode
        NoError = 0
        Unknown
        UnknownError
        Unhandled
        EXCEPTION
        NOT_HANDLED_EXCEPTION
        TransactionError
        TXDBError
        DbNotConfigured
        DatabaseQueryFailed
        DatabaseNullResults
        NoRecordsFound
        NO_STATION_BY_NAME
        StationNotAuthorized
        InvalidLicenseKey
        InvalidUserNamePassword
        UserAuthenticationFailed
    End Enum

    ''' <summary>
    ''' Const strings are copied into each assembly that uses them when that assembly is compiled,
    ''' so a changed message reaches other assemblies only after they are rebuilt.
    ''' </summary>
    Public NotInheritable Class CoreRetMsgs
        Public NotInheritable Class GenericReturnMsgs
            Public Const TransactionError As String = "The transaction could not be completed."
        End Class
        Public NotInheritable Class SecurityMessages
            Public Const InvalidCredentials As String = "The credentials supplied are not valid."
        End Class
    End Class

    ''' <summary>
    ''' An error code and message; the object is in error while the code is not NoError.
    ''' </summary>
    <DataContract()>
    Public Class ErrorState
        ''' <summary>
        ''' Starts as NoError (0), so a new object is not in error until SetError is called with
        ''' another code.
        ''' </summary>
        <DataMember()> Public Property ErrCode As ErrorCode
        <DataMember()> Public Property ErrMsg As String = String.Empty

        Public Sub New()
        End Sub

        Public Sub New(code As ErrorCode, message As String)
            SetError(code, message)
        End Sub

        Public ReadOnly Property IsError As Boolean
            Get
                Return ErrCode <> ErrorCode.NoError
            End Get
        End Property

        ''' <summary>
        ''' Code and message are set independently. NoError with a message still reads as not in
        ''' error, and any other code with an empty or Nothing message still reads as an error.
        ''' </summary>
        Public Sub SetError(code As ErrorCode, message As String)
            ErrCode = code
            ErrMsg = message
        End Sub

        Public Sub ClearError()
            SetError(ErrorCode.NoError, String.Empty)
        End Sub
    End Class

    ''' <summary>A station's definition row.</summary>
    <DataContract()>
    Public Class StationMaster
        Inherits ErrorState

        <DataMember()> Public Property Name As String
        <DataMember()> Public Property StationType As String
        <DataMember()> Public Property Description As String
        <DataMember()> Public Property CreationDate As DateTime
        <DataMember()> Public Property ActivationKey As String
        <DataMember()> Public Property IPAddress As String
        <DataMember()> Public Property AuthToken As String
        <DataMember()> Public Property AuthTimestamp As DateTime
        <DataMember()> Public Property LicenseKey As String

        Public Sub New()
        End Sub

        Public Sub New(code As ErrorCode, message As String)
            MyBase.New(code, message)
        End Sub

        ''' <summary>
        ''' Compares every field except CreationDate and the inherited error state, so two rows that
        ''' differ only in creation date or error are equal. Strings use VB's = operator, which
        ''' treats Nothing as equal to an empty string.
        ''' </summary>
        Public Shared Operator =(a As StationMaster, b As StationMaster) As Boolean
            ' True when both are Nothing and False when only one is, so a null side is never
            ' dereferenced.
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.Name = b.Name AndAlso a.StationType = b.StationType AndAlso a.Description = b.Description AndAlso
                a.ActivationKey = b.ActivationKey AndAlso a.IPAddress = b.IPAddress AndAlso a.AuthToken = b.AuthToken AndAlso
                a.AuthTimestamp = b.AuthTimestamp AndAlso a.LicenseKey = b.LicenseKey
        End Operator

        Public Shared Operator <>(a As StationMaster, b As StationMaster) As Boolean
            Return Not a = b
        End Operator

        ''' <summary>
        ''' String.Format writes Nothing as empty text, so a station named Dock1 with no type or
        ''' address gives "Dock1 (, )".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0} ({1}, {2})", Name, StationType, IPAddress)
        End Function
    End Class

    ''' <summary>
    ''' The state a station reports. UpTime counts from the moment IsOnLine last became True.
    ''' </summary>
    <DataContract()>
    Public Class StationStatus
        ''' <summary>
        ''' The backing fields, not IsOnLine, are the data members. Deserializing therefore restores
        ''' the stored start time instead of running the setter and restarting it.
        ''' </summary>
        <DataMember()> Private mIsOnLine As Boolean
        <DataMember()> Private mOnLineSince As DateTime
        <DataMember()> Public Property IsEnabled As Boolean
        <DataMember()> Public Property IsRunning As Boolean

        Public Property IsOnLine As Boolean
            Get
                Return mIsOnLine
            End Get
            Set(value As Boolean)
                ' Only a change from False to True restarts the clock. Setting True twice keeps
                ' the first start time, and setting False leaves the old time in place, unused
                ' until the station comes online again.
                If value AndAlso Not mIsOnLine Then mOnLineSince = DateTime.Now
                mIsOnLine = value
            End Set
        End Property

        Public ReadOnly Property UpTime As TimeSpan
            Get
                ' Measured on local clock time and zero whenever offline. For example, a station
                ' switched online 300 seconds ago gives 00:05:00.
                Return If(mIsOnLine, DateTime.Now - mOnLineSince, TimeSpan.Zero)
            End Get
        End Property

        ''' <summary>
        ''' Goes through the IsOnLine setter, so the start time is not copied. An offline target
        ''' that becomes online starts its UpTime now, while one already online keeps its own start
        ''' time. other must not be Nothing.
        ''' </summary>
        Public Sub Copy(other As StationStatus)
            IsOnLine = other.IsOnLine
            IsEnabled = other.IsEnabled
            IsRunning = other.IsRunning
        End Sub
    End Class

    ''' <summary>A change of station status; the flags compare the old and new status as given.</summary>
    Public Class StationStatusEvent
        Public ReadOnly Property StnMaster As StationMaster
        Public ReadOnly Property NewStatus As StationStatus
        Public ReadOnly Property IsOnLineChanged As Boolean
        Public ReadOnly Property IsEnabledChanged As Boolean
        Public ReadOnly Property IsRunningChanged As Boolean

        Public Sub New(master As StationMaster, oldStatus As StationStatus, newStatus As StationStatus)
            StnMaster = master
            Me.NewStatus = newStatus
            ' The flags are fixed here, so later changes to either status object do not update
            ' them. Both statuses must not be Nothing, and only the new one is kept.
            IsOnLineChanged = oldStatus.IsOnLine <> newStatus.IsOnLine
            IsEnabledChanged = oldStatus.IsEnabled <> newStatus.IsEnabled
            IsRunningChanged = oldStatus.IsRunning <> newStatus.IsRunning
        End Sub

        Public Function AnyStateChanges() As Boolean
            Return IsOnLineChanged OrElse IsEnabledChanged OrElse IsRunningChanged
        End Function
    End Class

    ''' <summary>A tracked station: its definition, its status and its last transaction.</summary>
    <DataContract()>
    Public Class StationInfo
        <DataMember()> Public Property StnMaster As StationMaster
        ''' <summary>
        ''' Every StationInfo starts with its own offline, disabled, not-running status.
        ''' </summary>
        <DataMember()> Public Property StnStatus As StationStatus = New StationStatus()
        <DataMember()> Public Property LastTxTime As DateTime
        <DataMember()> Public Property LastTransaction As String

        ''' <summary>
        ''' master is not checked, so UniqueID, Name and IPAddress throw NullReferenceException
        ''' while it is Nothing.
        ''' </summary>
        Public Sub New(master As StationMaster)
            StnMaster = master
        End Sub

        Public ReadOnly Property UniqueID As String
            Get
                ' Same value as Name, so two stations with the same name share one id.
                Return StnMaster.Name
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return StnMaster.Name
            End Get
        End Property

        Public ReadOnly Property IPAddress As String
            Get
                Return StnMaster.IPAddress
            End Get
        End Property

        Public ReadOnly Property IsOnLine As Boolean
            Get
                Return StnStatus.IsOnLine
            End Get
        End Property

        Public Sub LogTransaction(transaction As String)
            LastTransaction = transaction
            LastTxTime = DateTime.Now
        End Sub

        Public Sub StationLoggedOn()
            ' Sets the status before logging, so a new UpTime start time is taken just before
            ' LastTxTime.
            StnStatus.IsOnLine = True
            LogTransaction("LoggedOn")
        End Sub

        Public Sub StationLoggedOff()
            StnStatus.IsOnLine = False
            LogTransaction("LoggedOff")
        End Sub
    End Class

    Public Enum StationEventType
        StationAdded
        StationLoggedOn
        StationUpdated
        StationRemoved
        StationRunEnable
    End Enum

    ''' <summary>Whether a database (named by ServiceName) is open, and the last error.</summary>
    <DataContract()>
    Public Class ServiceStatus
        Public Enum ServiceState
            Unknown
            Open
            Closed
        End Enum

        <DataMember()> Public Property ServiceName As String
        <DataMember()> Public Property IsOpen As Boolean
        <DataMember()> Public Property ErrMsg As String
        ''' <summary>
        ''' The constructor sets IsOpen but not this, so state stays Unknown, even while IsOpen is
        ''' True, until SetState is called.
        ''' </summary>
        <DataMember()> Public Property state As ServiceState = ServiceState.Unknown

        Public Sub New(serviceName As String, isOpen As Boolean, errMsg As String)
            Me.ServiceName = serviceName
            Me.IsOpen = isOpen
            Me.ErrMsg = errMsg
        End Sub

        Public Sub SetState(isOpen As Boolean, errMsg As String)
            Me.IsOpen = isOpen
            Me.ErrMsg = errMsg
            ' Keeps state in step with IsOpen; setting IsOpen directly does not.
            state = If(isOpen, ServiceState.Open, ServiceState.Closed)
        End Sub
    End Class

End Namespace
