' Stand-in for the attach half of Visual Basic's GetObject. There is no running-object table here,
' so GetObject(, "X") can find no running program: this module keeps the process's one running
' instance of each class instead, made with CreateObject on the first call. Being in the global
' namespace, it is found before Microsoft.VisualBasic's GetObject; any other call goes on to that.
Public Module RunningObjects
    Private ReadOnly running As New Dictionary(Of String, Object)

    Public Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal [Class] As String = Nothing) As Object
        If String.IsNullOrEmpty(PathName) AndAlso Not String.IsNullOrEmpty([Class]) Then
            If Not running.ContainsKey([Class]) Then running([Class]) = CreateObject([Class])
            Return running([Class])
        End If
        Return Interaction.GetObject(PathName, [Class])
    End Function
End Module
