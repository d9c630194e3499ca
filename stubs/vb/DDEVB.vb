' Stand-in for the DDEVB component's DDE conversation with the CRM (neither exists here).
' DDEInit opens a conversation only while the file named by the environment variable DNC_CRM_FILE
' exists; it holds the CRM's answers as item=value lines (&UserName, &SysDir, Contact1->Phone1, ...)
' and is read anew at each DDEInit. The component's own licence is never granted: RegisterMe
' always refuses.
Namespace DDEVB

    Public Class TCCDDEClass

        Private oValues As Dictionary(Of String, String)

        Public Function DDEInit(ByVal sApplication As String, ByVal sTopic As String) As Integer
            Dim sFile As String = Environment.GetEnvironmentVariable("DNC_CRM_FILE")
            If String.IsNullOrEmpty(sFile) OrElse Not IO.File.Exists(sFile) Then Return 0
            oValues = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each sLine As String In IO.File.ReadAllLines(sFile)
                Dim iPos As Integer = sLine.IndexOf("="c)
                If iPos > 0 Then oValues(sLine.Substring(0, iPos).Trim()) = sLine.Substring(iPos + 1).Trim()
            Next
            Return 1
        End Function

        Public Function RegisterMe(ByVal sKey As String) As Boolean
            Return False
        End Function

        Public Function DDERequest(ByVal hConv As Integer, ByVal sItem As String) As String
            Dim sValue As String = Nothing
            If hConv <> 0 AndAlso oValues IsNot Nothing Then oValues.TryGetValue(sItem, sValue)
            Return If(sValue, "")
        End Function

        Public Sub DDEClose(ByVal hConv As Integer)
            oValues = Nothing
        End Sub

    End Class

End Namespace
