''' <summary>
''' Appends one line, "dd.MM.yyyy HH:mm:ss - message", to Bravo.log in the application's base
''' directory on each call.
''' </summary>
Public Class LOG
    Public Shared Sub WriteLog(ByVal Message As String)
        Dim oFilePath As String
        Dim oText As String = ""

        oFilePath = AppDomain.CurrentDomain.BaseDirectory & "\Bravo.log"
        oText = Format(Date.Now, "dd.MM.yyyy HH:mm:ss") & " - " & Message & vbCrLf

        My.Computer.FileSystem.WriteAllText(oFilePath, oText, True)
    End Sub
End Class
