' A stand-in for Visual Basic's GetObject, which under Mono has no running objects to attach to and
' raises error 429 whenever no path is given. It stands in the global namespace, so the add-in's
' unchanged calls bind to it ahead of the imported Microsoft.VisualBasic.
Public Module RunningObjects
    ''' <summary>The objects registered as running, by class name, as a host registers itself when it starts.</summary>
    Friend ReadOnly Running As New Dictionary(Of String, Object)

    Public Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal [Class] As String = Nothing) As Object
        If PathName Is Nothing AndAlso [Class] IsNot Nothing AndAlso Running.ContainsKey([Class]) Then Return Running([Class])
        Return Microsoft.VisualBasic.Interaction.GetObject(PathName, [Class])
    End Function
End Module
