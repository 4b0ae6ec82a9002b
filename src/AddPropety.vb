' An Inventor add-in that keeps a fixed set of user properties in the active drawing filled in
' from the model shown in the first view of the first sheet. When a drawing is activated, it makes
' sure the eight property names exist in the fourth property set. It then fills the mass and
' material fields, or clears them if the first sheet has no views, and subscribes to that
' drawing's change events and to user command events. The change and command handlers recompute
' the sheet-count flag, the scale text and the mass and material fields after sheet edits,
' property edits, base view creation, view editing and view deletion.
Imports Inventor
Imports System.Runtime.InteropServices

''' <summary>
''' Makes sure every property name that clsChangeProperties reads or writes by name exists in the
''' drawing.
''' </summary>
<ComVisible(False)> Public Class clsRessurectProperties
    ''' <summary>
    ''' Taken from the running Inventor instance by GetObject rather than from the add-in site, and
    ''' set back to Nothing at the end of each public routine.
    ''' </summary>
    Private oApp As Inventor.Application

    ''' <summary>
    ''' Scans the fourth property set once per name and adds any missing name with an empty value;
    ''' properties that already exist keep their values, so calling this repeatedly is harmless.
    ''' </summary>
    Public Sub ResurrectPropereties()
        oApp = GetObject(, "Inventor.Application")
        Dim oDrawingDoc As DrawingDocument = oApp.ActiveDocument
        Dim bFound As Boolean
        Dim oProperty As Inventor.Property

        Dim PropertyNames() As String = {"FirstSheet", "MaterialDownLine", "MaterialLine", "MaterialUpLine", _
        "RollingMaterial", "SingleMaterial", "UserMass", "UserScale"}
        For Each strName As Object In PropertyNames
            bFound = False
            For Each oProperty In oDrawingDoc.PropertySets.Item(4)
                If oProperty.Name = strName Then
                    bFound = True
                End If
            Next
            ' PropertySets.Add takes the value first and the name second, so each new property
            ' starts empty.
            If bFound = False Then oDrawingDoc.PropertySets.Item(4).Add("", strName)
        Next

        oApp = Nothing
    End Sub
    ''' <summary>
    ''' Counts how many of the eight names are found in the fourth property set and returns True
    ''' only when that count equals the array length; for example, 7 matches out of 8 gives False.
    ''' </summary>
    Public Function TestProperties() As Boolean
        oApp = GetObject(, "Inventor.Application")
        Dim oDrawingDoc As DrawingDocument = oApp.ActiveDocument
        TestProperties = False
        Dim oProperty As Inventor.Property
        Dim nSum As Integer
        Dim PropertyNames() As String = {"FirstSheet", "MaterialDownLine", "MaterialLine", "MaterialUpLine", _
        "RollingMaterial", "SingleMaterial", "UserMass", "UserScale"}
        nSum = 0
        For Each strName As Object In PropertyNames
            For Each oProperty In oDrawingDoc.PropertySets.Item(4)
                If oProperty.Name = strName Then
                    nSum = nSum + 1
                End If
            Next
        Next
        TestProperties = (nSum = PropertyNames.Length)
    End Function
End Class
''' <summary>
''' Computes the text values for mass, material, scale and the first-sheet flag, and writes them
''' into the drawing's fourth property set by property name.
''' </summary>
<ComVisible(False)> Public Class clsChangeProperties
    Private oApp As Inventor.Application
    Private oDrawingDoc As DrawingDocument
    ''' <summary>
    ''' Holds the raw mass read from the referenced part or assembly before CorrectMass turns it
    ''' into text.
    ''' </summary>
    Private ViewMass As Object
    Private BaseViewScale As Object
    Private Material As String
    ''' <summary>
    ''' Shared loop counter used by UpdateMaterial and by SingleMaterial; UpdateMaterial calls
    ''' SingleMaterial first and only then resets i for its own loops.
    ''' </summary>
    Private i As Integer

    ''' <summary>
    ''' Requires the first sheet to have at least one view, which every caller checks first. A part
    ''' gives material and mass, an assembly gives mass only with the material fields blanked, and
    ''' any other document type clears all six fields.
    ''' </summary>
    Public Sub UpdateUserProperties()
        oApp = GetObject(, "Inventor.Application")
        oDrawingDoc = oApp.ActiveDocument

        Dim oViewDoc As Document
        oViewDoc = oDrawingDoc.Sheets(1).DrawingViews(1).ReferencedFile.ReferencedDocument
        If oViewDoc Is Nothing = True Then
            ' If the referenced model is not loaded, it is opened invisibly (OpenVisible = False)
            ' so its material and mass can be read.
            oViewDoc = oApp.Documents.Open(oDrawingDoc.Sheets(1).DrawingViews(1).ReferencedFile.FullFileName, False)
        End If
        If oViewDoc.DocumentType = DocumentTypeEnum.kPartDocumentObject Then
            Dim oPartDoc As PartDocument
            oPartDoc = oViewDoc
            Material = oPartDoc.ComponentDefinition.Material.Name
            ' The current SingleMaterial value decides whether any material field is rewritten; a
            ' marker such as "-" or "см. ..." stops the update, even when the new material is
            ' split across the other fields.
            If OrderChange(oDrawingDoc.PropertySets.Item(4).Item("SingleMaterial").Value) = True Then UpdateMaterial(Material)
            ViewMass = oPartDoc.ComponentDefinition.MassProperties.Mass()
            If OrderChange(oDrawingDoc.PropertySets.Item(4).Item("UserMass").Value) = True Then oDrawingDoc.PropertySets.Item(4).Item("UserMass").Value = CorrectMass(ViewMass)
        ElseIf oViewDoc.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject Then
            Dim oAssemblyDoc As AssemblyDocument
            oAssemblyDoc = oViewDoc
            ViewMass = oAssemblyDoc.ComponentDefinition.MassProperties.Mass()
            If OrderChange(oDrawingDoc.PropertySets.Item(4).Item("UserMass").Value) = True Then oDrawingDoc.PropertySets.Item(4).Item("UserMass").Value = CorrectMass(ViewMass)
            ' An assembly has no single material, so all material fields are emptied while the
            ' mass is still updated.
            oDrawingDoc.PropertySets.Item(4).Item("RollingMaterial").Value = ""
            oDrawingDoc.PropertySets.Item(4).Item("MaterialUpLine").Value = ""
            oDrawingDoc.PropertySets.Item(4).Item("MaterialDownLine").Value = ""
            oDrawingDoc.PropertySets.Item(4).Item("MaterialLine").Value = ""
            oDrawingDoc.PropertySets.Item(4).Item("SingleMaterial").Value = ""
        Else
            oDrawingDoc.PropertySets.Item(4).Item("UserMass").Value = ""
            oDrawingDoc.PropertySets.Item(4).Item("RollingMaterial").Value = ""
            oDrawingDoc.PropertySets.Item(4).Item("MaterialUpLine").Value = ""
            oDrawingDoc.PropertySets.Item(4).Item("MaterialDownLine").Value = ""
            oDrawingDoc.PropertySets.Item(4).Item("MaterialLine").Value = ""
            oDrawingDoc.PropertySets.Item(4).Item("SingleMaterial").Value = ""
        End If

        oApp = Nothing
    End Sub
    ''' <summary>
    ''' Blanks every managed field except FirstSheet; it is used when the first sheet has no views.
    ''' </summary>
    Public Sub DeleteProperties()
        oApp = GetObject(, "Inventor.Application")
        oDrawingDoc = oApp.ActiveDocument
        oDrawingDoc.PropertySets.Item(4).Item("UserMass").Value = ""
        oDrawingDoc.PropertySets.Item(4).Item("RollingMaterial").Value = ""
        oDrawingDoc.PropertySets.Item(4).Item("MaterialUpLine").Value = ""
        oDrawingDoc.PropertySets.Item(4).Item("MaterialDownLine").Value = ""
        oDrawingDoc.PropertySets.Item(4).Item("MaterialLine").Value = ""
        oDrawingDoc.PropertySets.Item(4).Item("SingleMaterial").Value = ""
        oDrawingDoc.PropertySets.Item(4).Item("UserScale").Value = ""
        oApp = Nothing
    End Sub
    ''' <summary>
    ''' Depends on oApp having been set by UpdateUserProperties. A material name with exactly two
    ''' '|' or '\' separators is split into a fraction: for example, "A|BCD|EF" gives
    ''' RollingMaterial "A", MaterialUpLine "BCD", MaterialDownLine "EF" and MaterialLine "____".
    ''' Any other name is written whole to SingleMaterial.
    ''' </summary>
    Private Sub UpdateMaterial(ByVal Material As String)
        oDrawingDoc = oApp.ActiveDocument
        If SingleMaterial(Material) = True Then
            oDrawingDoc.PropertySets.Item(4).Item("RollingMaterial").Value = ""
            oDrawingDoc.PropertySets.Item(4).Item("MaterialUpLine").Value = ""
            oDrawingDoc.PropertySets.Item(4).Item("MaterialDownLine").Value = ""
            oDrawingDoc.PropertySets.Item(4).Item("MaterialLine").Value = ""
            oDrawingDoc.PropertySets.Item(4).Item("SingleMaterial").Value = Material
        Else
            Dim nFirstSimvol As Integer
            Dim MaterialDownLine As String
            Dim MaterialUpLine As String
            Dim MaterialLine As String
            i = 1
            ' This finds the first separator; setting i to Len ends the loop once the increment
            ' runs. The last character is never checked here, which is enough because a second
            ' separator must follow.
            Do While i < Len(Material)
                If Mid(Material, i, 1) = "|" Or Mid(Material, i, 1) = "\" Then
                    nFirstSimvol = i
                    i = Len(Material)
                End If
                i = i + 1
            Loop
            Dim nSimvol As Integer
            ' The search for the second separator starts just after the first one; in "A|BCD|EF",
            ' nFirstSimvol = 2 and nSimvol = 6.
            i = nFirstSimvol + 1
            Do While i <= Len(Material)
                If Mid(Material, i, 1) = "|" Or Mid(Material, i, 1) = "\" Then
                    nSimvol = i
                    i = Len(Material)
                End If
                i = i + 1
            Loop
            ' The length nSimvol - nFirstSimvol - 1 takes only the text between the two
            ' separators: 6 - 2 - 1 = 3 gives "BCD".
            MaterialUpLine = Mid(Material, nFirstSimvol + 1, nSimvol - nFirstSimvol - 1)
            MaterialDownLine = Mid(Material, nSimvol + 1, Len(Material) - nSimvol)
            oDrawingDoc.PropertySets.Item(4).Item("SingleMaterial").Value = ""
            oDrawingDoc.PropertySets.Item(4).Item("RollingMaterial").Value = Mid(Material, 1, nFirstSimvol - 1)
            oDrawingDoc.PropertySets.Item(4).Item("MaterialUpLine").Value = MaterialUpLine
            oDrawingDoc.PropertySets.Item(4).Item("MaterialDownLine").Value = MaterialDownLine
            ' The underscore line follows the longer of the two lines; when both are the same
            ' length, the down line is used, which gives the same count.
            If Len(MaterialDownLine) < Len(MaterialUpLine) Then
                ' From 0 To Len runs Len + 1 times, so the line is one underscore longer than the
                ' text: 3 characters give 4 underscores.
                For i = 0 To Len(MaterialUpLine)
                    MaterialLine = MaterialLine & "_"
                Next
                oDrawingDoc.PropertySets.Item(4).Item("MaterialLine").Value = MaterialLine
            Else
                For i = 0 To Len(MaterialDownLine)
                    MaterialLine = MaterialLine & "_"
                Next
                oDrawingDoc.PropertySets.Item(4).Item("MaterialLine").Value = MaterialLine
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rounds down with Int to a precision that depends on size. For example, 123456.7 becomes
    ''' "123т", 23456.78 becomes "23.4т", 456.7 becomes "456", 12.34 becomes "12.3" and 3.14159
    ''' becomes "3.14".
    ''' </summary>
    Private Function CorrectMass(ByVal ViewMass As Object) As String
        Select Case ViewMass
            Case Is >= 100000
                ViewMass = ViewMass / 1000
                ViewMass = Int(ViewMass)
                ViewMass = ViewMass & "т"
            Case Is >= 10000
                ViewMass = ViewMass / 1000
                ViewMass = Int(ViewMass * 10) / 10
                ViewMass = ViewMass & "т"
            Case Is >= 100
                ViewMass = Int(ViewMass)
            Case Is >= 10
                ViewMass = Int(ViewMass * 10) / 10
            Case Is >= 1
                ViewMass = Int(ViewMass * 100) / 100
            ' Below 1, 0.001 is added before truncating to three decimals, so 0.1234 gives 0.124
            ' and 0.0004 gives 0.001 instead of 0.
            Case Else
                ViewMass = Int((ViewMass + 0.001) * 1000) / 1000
        End Select
        ' CStr formats with the current culture, so the decimal separator follows the system
        ' settings.
        CorrectMass = CStr(ViewMass)
    End Function
    ''' <summary>
    ''' Counts the '|' and '\' characters and returns False only for exactly two, so names with one
    ''' or three separators are treated as a single material and written whole.
    ''' </summary>
    Private Function SingleMaterial(ByVal Material As String) As Boolean
        SingleMaterial = True
        Dim nSimvol As Double
        For i = 1 To Len(Material)
            If Mid(Material, i, 1) = "|" Or Mid(Material, i, 1) = "\" Then
                nSimvol += 1
            End If
        Next
        If nSimvol = 2 Then SingleMaterial = False
    End Function
    ''' <summary>
    ''' A scale of 1 or more becomes "N:1", for example 2 gives "2:1". A smaller scale is inverted
    ''' and truncated to one decimal, so 0.5 gives "1:2" and 0.3 gives "1:3.3".
    ''' </summary>
    Public Function CorrectScale(ByVal ViewScale As Object) As String
        If ViewScale >= 1 Then
            CorrectScale = CStr(ViewScale) & ":1"
        Else
            CorrectScale = "1:" & Int(1 / ViewScale * 10) / 10
        End If
    End Function
    ''' <summary>
    ''' Returns False when the trimmed, lowercased value is "_", "-" or "__", or starts with "см.";
    ''' callers write a field only when this returns True, which leaves such manual entries
    ''' untouched.
    ''' </summary>
    Public Function OrderChange(ByVal PropertyValue As Object) As Boolean
        OrderChange = True
        PropertyValue = Trim(LCase(PropertyValue))
        If PropertyValue = "_" Or PropertyValue = "-" Or PropertyValue = "__" Or Left(PropertyValue, 3) = "см." Then OrderChange = False
    End Function
    ''' <summary>
    ''' Counts only sheets that are not excluded from the count. FirstSheet becomes "1" for two or
    ''' more counted sheets and blank for zero or one, and a drawing with no sheets is left
    ''' unchanged.
    ''' </summary>
    Public Sub UpdateNumberFirstSheet()
        oApp = GetObject(, "Inventor.Application")
        oDrawingDoc = oApp.ActiveDocument
        Dim nSheetCounts As Integer = 0
        Dim oSheet As Sheet
        If oDrawingDoc.Sheets.Count <> 0 Then
            For Each oSheet In oDrawingDoc.Sheets
                If oSheet.ExcludeFromCount = False Then nSheetCounts = nSheetCounts + 1
            Next
            If nSheetCounts = 1 Or nSheetCounts = 0 Then
                oDrawingDoc.PropertySets.Item(4).Item("FirstSheet").Value = ""
            Else : oDrawingDoc.PropertySets.Item(4).Item("FirstSheet").Value = "1"
            End If
        End If
        oApp = Nothing
    End Sub
End Class
''' <summary>
''' COM-registered add-in server that Inventor loads and calls through ApplicationAddInServer.
''' </summary>
<ComClass("3ED6E2D7-180D-4762-B3A7-ED7C8EBF42A0")> _
Public Class AddPropertiesServer
    Implements Inventor.ApplicationAddInServer
    Private WithEvents eDrawingChange As Inventor.DocumentEvents
    Private WithEvents eActivateDrawing As Inventor.ApplicationEvents
    Private WithEvents oUserInputEvents As Inventor.UserInputEvents
    Private ChangeProp As New clsChangeProperties
    Private RessurectProp As New clsRessurectProperties
#Region "Member variables"
    'Inventor application object.
    Private _inventorApplication As Inventor.Application
    ''' <summary>
    ''' Name of the first view on sheet 1, captured just before a DeleteViews change; after
    ''' AppDeleteCmd it is compared with the new first view to tell whether that view was removed.
    ''' </summary>
    Private NameBaseView As String

    ''' <summary>
    ''' Only application events are hooked here; drawing change events and user input events are
    ''' attached per drawing in OnActivateDocument.
    ''' </summary>
    Public Sub Activate(ByVal AddInSiteObject As Inventor.ApplicationAddInSite, ByVal FirstTime As Boolean) Implements Inventor.ApplicationAddInServer.Activate
        'Initialize AddIn members.
        _inventorApplication = AddInSiteObject.Application
        eActivateDrawing = _inventorApplication.ApplicationEvents
    End Sub

    ''' <summary>
    ''' Releases the application COM object and drops every event source, so no handler runs after
    ''' deactivation; the GC calls then let the released objects be finalized.
    ''' </summary>
    Public Sub Deactivate() Implements Inventor.ApplicationAddInServer.Deactivate
        'Release objects.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(_inventorApplication)
        _inventorApplication = Nothing
        NameBaseView = Nothing
        eDrawingChange = Nothing
        eActivateDrawing = Nothing
        oUserInputEvents = Nothing
        ChangeProp = Nothing
        RessurectProp = Nothing
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    Public ReadOnly Property Automation() As Object Implements Inventor.ApplicationAddInServer.Automation
        Get
            Return Nothing
        End Get
    End Property

    Public Sub ExecuteCommand(ByVal CommandID As Integer) Implements Inventor.ApplicationAddInServer.ExecuteCommand
    End Sub

#End Region

    ''' <summary>
    ''' Exceptions from the property updates are caught and discarded, so a failure never interrupts
    ''' the document switch.
    ''' </summary>
    Private Sub eActivateDrawing_OnActivateDocument(ByVal DocumentObject As _
                Inventor._Document, ByVal BeforeOrAfter As Inventor.EventTimingEnum, _
                ByVal Context As Inventor.NameValueMap, ByRef HandlingCode As Inventor.HandlingCodeEnum) _
                Handles eActivateDrawing.OnActivateDocument
        'Выполняется при открытии и переключении документа
        If BeforeOrAfter = EventTimingEnum.kAfter Then
            Try
                If DocumentObject.DocumentType = DocumentTypeEnum.kDrawingDocumentObject Then
                    ' Adds the property names first, because the updates that follow look the
                    ' properties up directly by name.
                    RessurectProp.ResurrectPropereties()
                    ' DocumentObject is the generic _Document type, so Sheets is resolved by late
                    ' binding at run time.
                    If DocumentObject.Sheets(1).DrawingViews.Count <> 0 Then
                        ChangeProp.UpdateUserProperties()
                        DocumentObject.Update()
                    Else
                        ChangeProp.DeleteProperties()
                        DocumentObject.Update()
                    End If
                    ' Attaches OnChange to this drawing only; any previously hooked document's
                    ' events are replaced.
                    eDrawingChange = CType(DocumentObject, Document).DocumentEvents
                    oUserInputEvents = _inventorApplication.CommandManager.UserInputEvents
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub
    Private Sub eActivateDrawing_OnDeactivateDocument(ByVal DocumentObject As _
                Inventor._Document, ByVal BeforeOrAfter As Inventor.EventTimingEnum, _
                ByVal Context As Inventor.NameValueMap, ByRef HandlingCode As Inventor.HandlingCodeEnum) _
                Handles eActivateDrawing.OnDeactivateDocument
        'Выполняется при закрытии или переключении документа
        If DocumentObject.DocumentType = DocumentTypeEnum.kDrawingDocumentObject Then
            ' Unhooks the drawing events before the switch, so handlers never act on a drawing
            ' that is no longer active.
            If BeforeOrAfter = EventTimingEnum.kBefore Then
                oUserInputEvents = Nothing
                eDrawingChange = Nothing
                NameBaseView = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' eDrawingChange is set to Nothing at the start so the property writes below do not raise this
    ''' handler again, and it is reattached at the end.
    ''' </summary>
    Private Sub eDrawingChange_OnChange(ByVal ReasonsForChange As Inventor.CommandTypesEnum, _
                 ByVal BeforeOrAfter As Inventor.EventTimingEnum, _
                 ByVal Context As Inventor.NameValueMap, _
                 ByRef HandlingCode As Inventor.HandlingCodeEnum) Handles eDrawingChange.OnChange
        'выполняется при любом изменении в чертеже
        eDrawingChange = Nothing
        Dim oDrawingDoc As DrawingDocument = _inventorApplication.ActiveDocument
        ' When the context carries four entries and the first element of the fourth is
        ' "DeleteViews", the first view's name is stored before deletion for the AppDeleteCmd
        ' check.
        If Context.Count = 4 Then
            If Context(4)(0) = "DeleteViews" Then
                If BeforeOrAfter = EventTimingEnum.kBefore Then
                    If oDrawingDoc.Sheets.Item(1).DrawingViews.Count <> 0 Then
                        NameBaseView = oDrawingDoc.Sheets.Item(1).DrawingViews.Item(1).Name
                    End If
                End If
            End If
        End If
        ' After a sheet is added, deleted or has its properties changed, the sheet count may
        ' differ, so the names are restored and FirstSheet is recomputed; this block is outside
        ' the Try.
        If (Context.Item("InternalName") = "NewDrawingSheet") Or _
            (Context.Item("InternalName") = "DeleteSheet") Or _
            (Context.Item("InternalName") = "ChangeSheetProperties") Then
            If BeforeOrAfter = EventTimingEnum.kAfter Then
                RessurectProp.ResurrectPropereties()
                ChangeProp.UpdateNumberFirstSheet()
                oDrawingDoc.Update()
            End If
        End If
        Try
            If Context.Count = 4 Then
                If Context(4)(0) = "PropertyEdit" Then
                    If BeforeOrAfter = EventTimingEnum.kAfter Then
                        RessurectProp.ResurrectPropereties()
                        ChangeProp.UpdateNumberFirstSheet()
                        If oDrawingDoc.Sheets.Item(1).DrawingViews.Count <> 0 Then
                            ' The scale is taken from the first view of sheet 1, and only when
                            ' UserScale does not hold a manual marker.
                            If ChangeProp.OrderChange(oDrawingDoc.PropertySets.Item(4).Item("UserScale").Value) = True Then oDrawingDoc.PropertySets.Item(4).Item("UserScale").Value = ChangeProp.CorrectScale(oDrawingDoc.Sheets.Item(1).DrawingViews.Item(1).Scale)
                            ChangeProp.UpdateUserProperties()
                        Else : ChangeProp.DeleteProperties()
                        End If
                        oDrawingDoc.Update()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        ' Reattaches to whatever document is active at that moment.
        eDrawingChange = _inventorApplication.ActiveDocument.DocumentEvents
    End Sub
    ''' <summary>
    ''' OnChange is detached while this handler writes properties and is reattached at the end,
    ''' whatever the command was.
    ''' </summary>
    Private Sub oUserInputEvents_OnTerminateCommand(ByVal CommandName As String, ByVal Context As Inventor.NameValueMap) _
                Handles oUserInputEvents.OnTerminateCommand
        'выполняется при любой команде
        eDrawingChange = Nothing
        Dim oDrawingDoc As DrawingDocument
        Dim BaseViewScale As Object
        ' After a base view is placed, both the scale and the mass and material fields are
        ' refreshed from the first view.
        If CommandName = "DrawingBaseViewCmd" Then
            oDrawingDoc = _inventorApplication.ActiveDocument
            If oDrawingDoc.Sheets.Item(1).DrawingViews.Count <> 0 Then
                BaseViewScale = oDrawingDoc.Sheets.Item(1).DrawingViews.Item(1).Scale
                If ChangeProp.OrderChange(oDrawingDoc.PropertySets.Item(4).Item("UserScale").Value) = True Then oDrawingDoc.PropertySets.Item(4).Item("UserScale").Value = ChangeProp.CorrectScale(BaseViewScale)
                ChangeProp.UpdateUserProperties()
                oDrawingDoc.Update()
            End If
        End If
        ' Editing a view can change its scale but not its model, so only UserScale is recomputed.
        If CommandName = "DrawingViewEditCtxCmd" Then
            oDrawingDoc = _inventorApplication.ActiveDocument
            If oDrawingDoc.Sheets.Item(1).DrawingViews.Count <> 0 Then
                If ChangeProp.OrderChange(oDrawingDoc.PropertySets.Item(4).Item("UserScale").Value) = True Then oDrawingDoc.PropertySets.Item(4).Item("UserScale").Value = ChangeProp.CorrectScale(oDrawingDoc.Sheets.Item(1).DrawingViews.Item(1).Scale)
                oDrawingDoc.Update()
            End If
        End If
        ' After a deletion, an empty sheet clears the fields. If the first view's name differs
        ' from the one stored before deletion, another view is now first and the fields are
        ' rebuilt from it. NameBaseView is reset to empty in both cases.
        If CommandName = "AppDeleteCmd" Then
            oDrawingDoc = _inventorApplication.ActiveDocument
            If oDrawingDoc.Sheets.Item(1).DrawingViews.Count = 0 Then
                ChangeProp.DeleteProperties()
                NameBaseView = ""
                oDrawingDoc.Update()
            ElseIf oDrawingDoc.Sheets.Item(1).DrawingViews.Item(1).Name <> NameBaseView Then
                ChangeProp.UpdateUserProperties()
                BaseViewScale = oDrawingDoc.Sheets.Item(1).DrawingViews.Item(1).Scale
                If ChangeProp.OrderChange(oDrawingDoc.PropertySets.Item(4).Item("UserScale").Value) = True Then oDrawingDoc.PropertySets.Item(4).Item("UserScale").Value = ChangeProp.CorrectScale(BaseViewScale)
                NameBaseView = ""
                oDrawingDoc.Update()
            End If
        End If
        eDrawingChange = _inventorApplication.ActiveDocument.DocumentEvents
    End Sub
End Class
