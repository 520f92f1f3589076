Imports System.Data.SqlClient

Namespace RenleTro.Data

    ''' <summary>
    ''' Builds typed SqlParameters and reads column values, giving a default for DBNull.
    ''' </summary>
    Public NotInheritable Class SqlConnectionManager

        ''' <summary>
        ''' An nvarchar parameter of the given size. When nullable, Nothing or an empty string is sent
        ''' as NULL; otherwise Nothing is sent as an empty string.
        ''' </summary>
        Public Shared Function AsSqlParameter(name As String, value As String, size As Integer, nullable As Boolean) As SqlParameter
            Dim parameter As New SqlParameter(name, SqlDbType.NVarChar, size)
            If String.IsNullOrEmpty(value) Then
                parameter.Value = If(nullable, CObj(DBNull.Value), String.Empty)
            Else
                parameter.Value = value
            End If
            Return parameter
        End Function

        Public Shared Function AsSqlParameter(name As String, value As Integer) As SqlParameter
            Return New SqlParameter(name, SqlDbType.Int) With {.Value = value}
        End Function

        Public Shared Function AsSqlParameter(name As String, value As Long) As SqlParameter
            Return New SqlParameter(name, SqlDbType.BigInt) With {.Value = value}
        End Function

        Public Shared Function AsSqlParameter(name As String, value As Double) As SqlParameter
            Return New SqlParameter(name, SqlDbType.Float) With {.Value = value}
        End Function

        ''' <summary>
        ''' A datetime parameter. When nullable, DateTime.MinValue (no date) is sent as NULL.
        ''' </summary>
        Public Shared Function AsSqlParameter(name As String, value As DateTime, nullable As Boolean) As SqlParameter
            Dim parameter As New SqlParameter(name, SqlDbType.DateTime)
            parameter.Value = If(nullable AndAlso value = DateTime.MinValue, CObj(DBNull.Value), value)
            Return parameter
        End Function

        ''' <summary>The value as a string; trimmed when trim is set.</summary>
        Public Shared Function GetStringValue(value As Object, defaultValue As String, trim As Boolean) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
            Dim text = Convert.ToString(value)
            Return If(trim, text.Trim(), text)
        End Function

        Public Shared Function GetIntegerValue(value As Object, defaultValue As Integer) As Integer
            If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
            Return Convert.ToInt32(value)
        End Function

        Public Shared Function GetLongValue(value As Object, defaultValue As Long) As Long
            If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
            Return Convert.ToInt64(value)
        End Function

        Public Shared Function GetDecimalValue(value As Object, defaultValue As Decimal) As Decimal
            If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
            Return Convert.ToDecimal(value)
        End Function

        Public Shared Function GetBooleanValue(value As Object, defaultValue As Boolean) As Boolean
            If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
            Return Convert.ToBoolean(value)
        End Function

        Public Shared Function GetDateValue(value As Object, defaultValue As DateTime) As DateTime
            If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
            Return Convert.ToDateTime(value)
        End Function

    End Class

End Namespace
