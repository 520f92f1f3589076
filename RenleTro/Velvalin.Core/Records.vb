Imports System.Runtime.Serialization

Namespace RenleTro.Velvalin.Core

    ''' <summary>
    ''' DataContractSerializer sends only members marked DataMember, so a property added to this or
    ''' any derived response without the attribute never reaches the other side.
    ''' </summary>
    <DataContract()>
    Public Class CoreResponse
        Inherits ErrorState
        ''' <summary>
        ''' The constructor does not set this, so it stays DateTime.MinValue unless the code
        ''' building the response assigns it.
        ''' </summary>
        <DataMember()> Public Property CurrentTime As DateTime

        ''' <summary>
        ''' No parameterless constructor is declared, and DataContractSerializer needs none because
        ''' it creates instances without running any constructor.
        ''' </summary>
        Public Sub New(code As ErrorCode, message As String)
            MyBase.New(code, message)
        End Sub
    End Class

    <DataContract()>
    Public Class CoreAuthResponse
        Inherits CoreResponse
        ''' <summary>
        ''' The constructor sets neither field, so both stay Nothing unless assigned after
        ''' construction.
        ''' </summary>
        <DataMember()> Public Property AuthToken As String
        <DataMember()> Public Property StationType As String

        Public Sub New(code As ErrorCode, message As String)
            MyBase.New(code, message)
        End Sub
    End Class

    <DataContract()>
    Public Class CoreTicketLogResponse
        Inherits CoreResponse
        ''' <summary>
        ''' Both start as Nothing, and either can be filled without the other.
        ''' </summary>
        <DataMember()> Public Property TicketResponse As VelvalinLabel
        <DataMember()> Public Property LabelNum As String

        Public Sub New(code As ErrorCode, message As String)
            MyBase.New(code, message)
        End Sub
    End Class

    <DataContract()>
    Public Class CoreFGItemCodeLogResponse
        Inherits CoreResponse
        ''' <summary>
        ''' The New initializer runs only where the response is constructed. DataContractSerializer
        ''' skips constructors and initializers when it deserializes, so on the receiving side this
        ''' list is empty only if an empty list was sent, and it is Nothing if the member was
        ''' absent. The same holds for the lists of the responses below.
        ''' </summary>
        <DataMember()> Public Property FGItemCodeList As New List(Of FGItemCode)

        Public Sub New(code As ErrorCode, message As String)
            MyBase.New(code, message)
        End Sub
    End Class

    <DataContract()>
    Public Class CoreUnitMasterResponse
        Inherits CoreResponse
        <DataMember()> Public Property UnitMasterList As New List(Of UnitMaster)

        Public Sub New(code As ErrorCode, message As String)
            MyBase.New(code, message)
        End Sub
    End Class

    <DataContract()>
    Public Class CoreSageUnitMasterResponse
        Inherits CoreResponse
        <DataMember()> Public Property SageUnitMasterList As New List(Of SageUnitMaster)

        Public Sub New(code As ErrorCode, message As String)
            MyBase.New(code, message)
        End Sub
    End Class

    <DataContract()>
    Public Class CoreProductionRunMasterResponse
        Inherits CoreResponse
        <DataMember()> Public Property ProductionRunList As New List(Of ProductionRunMaster)

        Public Sub New(code As ErrorCode, message As String)
            MyBase.New(code, message)
        End Sub
    End Class

    <DataContract()>
    Public Class CoreMachineCenterResponse
        Inherits CoreResponse
        ''' <summary>
        ''' MachineCenterInfo_GetByMachineCenter and MachineCenterInfo_GetAll both return this type,
        ''' so even the lookup by one machine center answers with a list.
        ''' </summary>
        <DataMember()> Public Property MachineCenterList As New List(Of MachineCenter)

        Public Sub New(code As ErrorCode, message As String)
            MyBase.New(code, message)
        End Sub
    End Class

    <DataContract()>
    Public Class CoreTableMasterResponse
        Inherits CoreResponse
        ''' <summary>
        ''' The three TableMaster lookups of ICoreService return this type, so a lookup by RecordId
        ''' also answers with a list instead of a single entry. The insert and update calls return a
        ''' plain CoreResponse.
        ''' </summary>
        <DataMember()> Public Property TableMasterList As New List(Of TableMaster)

        Public Sub New(code As ErrorCode, message As String)
            MyBase.New(code, message)
        End Sub
    End Class

    ''' <summary>A ticket label and its finished-good lines.</summary>
    <DataContract()>
    Public Class VelvalinLabel
        ''' <summary>
        ''' LF, BF, PC, Lengths, Width, Thickness and NumOfFill are carried as String, while UMCost
        ''' and the two total costs are Decimal. The numeric-looking text fields travel unparsed.
        ''' </summary>
        <DataMember()> Public Property LabelNum As String
        <DataMember()> Public Property ItemCode As String
        <DataMember()> Public Property ProductSize As String
        <DataMember()> Public Property LF As String
        <DataMember()> Public Property BF As String
        <DataMember()> Public Property PC As String
        <DataMember()> Public Property Lengths As String
        <DataMember()> Public Property Width As String
        <DataMember()> Public Property Species As String
        <DataMember()> Public Property Grade As String
        <DataMember()> Public Property Thickness As String
        <DataMember()> Public Property Type As String
        <DataMember()> Public Property Vendor As String
        <DataMember()> Public Property WorkCenter As String
        <DataMember()> Public Property CountedBy As String
        <DataMember()> Public Property Ply As String
        <DataMember()> Public Property Cap As String
        <DataMember()> Public Property Fill As String
        <DataMember()> Public Property NumOfFill As String
        ''' <summary>
        ''' An unset DateField is DateTime.MinValue. The DateTime overload of
        ''' SqlConnectionManager.AsSqlParameter sends that value as NULL only when its nullable
        ''' argument is True.
        ''' </summary>
        <DataMember()> Public Property DateField As DateTime
        <DataMember()> Public Property Direction As String
        <DataMember()> Public Property MachineCenter As String
        <DataMember()> Public Property MachineID As String
        <DataMember()> Public Property UMCost As Decimal
        <DataMember()> Public Property TotalMaterialCostBF As Decimal
        <DataMember()> Public Property TotalMaterialCostLF As Decimal
        ''' <summary>
        ''' Unlike the response lists, this has no initializer, so a label built in code has
        ''' FGDetails as Nothing until a list is assigned.
        ''' </summary>
        <DataMember()> Public Property FGDetails As List(Of VelvalinFGDetails)
    End Class

    <DataContract()>
    Public Class VelvalinFGDetails
        ''' <summary>
        ''' Each line carries its own LabelNum, and the class holds no reference to a VelvalinLabel.
        ''' </summary>
        <DataMember()> Public Property LabelNum As String
        <DataMember()> Public Property Length As String
        <DataMember()> Public Property Pieces As String
        <DataMember()> Public Property LF As String
    End Class

    ''' <summary>SQL parameter names of a label's columns.</summary>
    Public NotInheritable Class VelvalinLabelConstants
        ''' <summary>
        ''' Each constant is the parameter name for the matching VelvalinLabel property, and most
        ''' are the property name with an @ prefix.
        ''' </summary>
        Public Const LABELNUM As String = "@LabelNum"
        Public Const ITEMCODE As String = "@ItemCode"
        Public Const PRODUCTSIZE As String = "@ProductSize"
        Public Const LF As String = "@LF"
        Public Const BF As String = "@BF"
        Public Const PC As String = "@PC"
        Public Const LENGTHS As String = "@Lengths"
        Public Const WIDTH As String = "@Width"
        Public Const SPECIES As String = "@Species"
        Public Const GRADE As String = "@Grade"
        Public Const THICKNESS As String = "@Thickness"
        Public Const TYPE As String = "@Type"
        Public Const VENDOR As String = "@Vendor"
        Public Const WORKCENTER As String = "@WorkCenter"
        Public Const COUNTEDBY As String = "@CountedBy"
        Public Const PLY As String = "@Ply"
        Public Const CAP As String = "@Cap"
        Public Const FILL As String = "@Fill"
        Public Const NUMOFFILL As String = "@NumOfFill"
        Public Const [DATE] As String = "@DateField"
        Public Const DIRECTION As String = "@Direction"
        Public Const MACHINECENTER As String = "@MachineCenter"
        Public Const MACHINEID As String = "@MachineID"
        Public Const UnitMaterialCost As String = "@UMCost"
        Public Const TotalMaterialCost As String = "@TotalMaterialCostBF"
        Public Const TotalMaterialCostLF As String = "@TotalMaterialCostLF"
    End Class

    ''' <summary>SQL parameter names of a finished-good line's own columns.</summary>
    Public NotInheritable Class VelvalinFGDetailsConstants
        Public Const Length As String = "@Length"
        Public Const Pieces As String = "@Pieces"
    End Class

    <DataContract()>
    Public Class FGItemCode
        <DataMember()> Public Property ItemCode As String
    End Class

    <DataContract()>
    Public Class UnitMaster
        ''' <summary>
        ''' RecId is Long here and in SageUnitMaster, while the RecordId of MachineCenter and
        ''' TableMaster is Integer.
        ''' </summary>
        <DataMember()> Public Property RecId As Long
        <DataMember()> Public Property ProdRun As String
        ''' <summary>
        ''' These are String, but UnitMaster_GetByInboundUnit and
        ''' UnitMaster_GetByInboundAndOutboundUnit take Long, so a value read here must parse as a
        ''' whole number before it can be looked up again.
        ''' </summary>
        <DataMember()> Public Property InboundUnit As String
        <DataMember()> Public Property OutboundUnit As String
        <DataMember()> Public Property UMCost As Decimal
        <DataMember()> Public Property TotalMaterialCost As Decimal
        <DataMember()> Public Property CountedBy As String
        <DataMember()> Public Property UnusedMaterialAmt As Integer
        <DataMember()> Public Property MaterialUM As String
        <DataMember()> Public Property ItemCode As String
        ''' <summary>
        ''' Lengths is an Integer here but a String on VelvalinLabel.
        ''' </summary>
        <DataMember()> Public Property Lengths As Integer
        <DataMember()> Public Property OutputProcess As String
        <DataMember()> Public Property Vendor As String
        <DataMember()> Public Property PO_Nbr As String
        ''' <summary>
        ''' A non-nullable DateTime, so an unset value is sent as DateTime.MinValue rather than left
        ''' out.
        ''' </summary>
        <DataMember()> Public Property TimeStamp As DateTime
    End Class

    <DataContract()>
    Public Class SageUnitMaster
        <DataMember()> Public Property RecId As Long
        <DataMember()> Public Property LotSerialNo As String
        <DataMember()> Public Property PurchaseOrderNo As String
        <DataMember()> Public Property UnitOfMeasure As String
        <DataMember()> Public Property UnitCost As Decimal
        <DataMember()> Public Property VendorNo As String
        <DataMember()> Public Property ItemCode As String
        ''' <summary>
        ''' LotQtyReceived and UnitCost are Decimal, so fractional quantities and costs are carried
        ''' without binary rounding.
        ''' </summary>
        <DataMember()> Public Property LotQtyReceived As Decimal
        <DataMember()> Public Property ProcessDateTime As DateTime
        <DataMember()> Public Property Thickness As String
        <DataMember()> Public Property Species As String
        <DataMember()> Public Property Grade As String
    End Class

    <DataContract()>
    Public Class ProductionRunMaster
        <DataMember()> Public Property ProdRun As String
        <DataMember()> Public Property MachineID As String
        <DataMember()> Public Property MachineCenter As String
        <DataMember()> Public Property StationName As String
        <DataMember()> Public Property InboundUnits As String
        <DataMember()> Public Property OutboundUnits As String
        <DataMember()> Public Property User As String
        ''' <summary>
        ''' OpenDate and CloseDate are nullable, so a run can have no close date, and Nothing is
        ''' sent as a nil element. TimeStamp below is a plain DateTime and always holds a value.
        ''' </summary>
        <DataMember()> Public Property OpenDate As DateTime?
        <DataMember()> Public Property CloseDate As DateTime?
        <DataMember()> Public Property Status As String
        <DataMember()> Public Property InputMaterial As String
        <DataMember()> Public Property OutputMaterial As String
        <DataMember()> Public Property SavedInboundUnits As String
        <DataMember()> Public Property SavedOutboundUnits As String
        <DataMember()> Public Property MaterialUM As String
        <DataMember()> Public Property ProductSize As String
        <DataMember()> Public Property TimeStamp As DateTime
    End Class

    ''' <summary>The fields a machine center requires.</summary>
    <DataContract()>
    Public Class MachineCenter
        <DataMember()> Public Property RecordId As Integer
        <DataMember()> Public Property MachineCenter As String
        ''' <summary>
        ''' Each Boolean starts False, so a MachineCenter built in code has none of these flags set
        ''' until one is assigned.
        ''' </summary>
        <DataMember()> Public Property MachineIDRequired As Boolean
        <DataMember()> Public Property RunNumberRequired As Boolean
        <DataMember()> Public Property StartTimeRequired As Boolean
        <DataMember()> Public Property EndTimeRequired As Boolean
        <DataMember()> Public Property ThicknessRequired As Boolean
        <DataMember()> Public Property SpeciesRequired As Boolean
        <DataMember()> Public Property GradeRequired As Boolean
        <DataMember()> Public Property InputQuantityUnit As String
        <DataMember()> Public Property OutputQuantityUnit As String
        <DataMember()> Public Property GlueUpRatioRequired As Boolean
        <DataMember()> Public Property OutputProductRequired As Boolean
        <DataMember()> Public Property YieldRequired As Boolean
        <DataMember()> Public Property Comment As String
        <DataMember()> Public Property WidthRequired As Boolean
        ''' <summary>
        ''' ItemCodes is a single String rather than a list like FGItemCodeList, and the record does
        ''' not define how several codes are separated.
        ''' </summary>
        <DataMember()> Public Property ItemCodes As String
    End Class

    ''' <summary>One entry of a lookup table.</summary>
    <DataContract()>
    Public Class TableMaster
        <DataMember()> Public Property RecordId As Integer
        <DataMember()> Public Property TableName As String
        <DataMember()> Public Property TableEntry As String
        <DataMember()> Public Property Description As String
        <DataMember()> Public Property Status As String
        <DataMember()> Public Property TimeStamp As DateTime

        ''' <summary>
        ''' For example, RecordId 12, TableName "Species" and TableEntry "Oak" give "12
        ''' Species/Oak". A Nothing name or entry is formatted as empty text, so the space and slash
        ''' remain.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0} {1}/{2}", RecordId, TableName, TableEntry)
        End Function
    End Class

End Namespace
