' Builds a per-machine settings folder path under the common application data folder, adding the
' company name and then the product name with illegal file-name characters removed. A Static local
' caches the path after the first call.
Option Strict On
Option Explicit On
Option Infer Off
Module GlobalFunctions

    Function GetUserConfigurationFolder() As String
        Static lstrConfigDir As String = Nothing

        If lstrConfigDir Is Nothing Then
            lstrConfigDir = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            lstrConfigDir = System.IO.Path.Combine(lstrConfigDir, RenleTro.Utility.Misc.RemoveIllegalCharsInFileName(My.Application.Info.CompanyName, ""))
            lstrConfigDir = System.IO.Path.Combine(lstrConfigDir, RenleTro.Utility.Misc.RemoveIllegalCharsInFileName(My.Application.Info.ProductName, ""))
        End If

        Return lstrConfigDir
    End Function
End Module
