' Plays the CAD host's part on the stand-in host: loads the add-in, opens a drawing, places a base
' view of a part in it, and prints the drawing's user-defined properties.
Imports Inventor

Module Example
    Function Main(ByVal Args() As String) As Integer
        If Args.Length < 3 Then
            Console.WriteLine("usage: Example.exe MATERIAL MASS SCALE")
            Return 1
        End If
        Dim App As New Application
        Dim Model As New PartDocument
        Model.ComponentDefinition.Material.Name = Args(0)
        Model.ComponentDefinition.MassProperties.Mass = Val(Args(1))
        App.Documents.Files("Part.ipt") = Model
        Dim Drawing As New DrawingDocument
        Drawing.Sheets.Add(New Sheet)
        App.ActiveDocument = Drawing

        Dim Server As New AddProperies.AddPropertiesServer
        Server.Activate(New ApplicationAddInSite With {.Application = App}, True)
        App.ApplicationEvents.RaiseOnActivateDocument(Drawing, EventTimingEnum.kAfter, New NameValueMap)

        Drawing.Sheets(1).DrawingViews.Add(New DrawingView With {.Name = "VIEW1", .Scale = Val(Args(2)),
            .ReferencedFile = New FileDescriptor With {.FullFileName = "Part.ipt"}})
        App.CommandManager.UserInputEvents.RaiseOnTerminateCommand("DrawingBaseViewCmd", New NameValueMap)

        For Each oProperty As [Property] In Drawing.PropertySets.Item(4)
            Console.WriteLine(oProperty.Name & " = " & oProperty.Value)
        Next
        Return 0
    End Function
End Module
