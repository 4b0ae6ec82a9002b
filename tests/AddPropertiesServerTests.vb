Imports System.Globalization
Imports System.Threading
Imports Inventor
Imports Xunit

' Every test drives the add-in through the one running host of the process.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own host, drawing and add-in,
''' and the new Application replaces the previous one in Running.
''' </summary>
Public Class AddPropertiesServerTests
    Private ReadOnly App As New Application
    Private ReadOnly Drawing As New DrawingDocument
    Private ReadOnly Server As New AddPropertiesServer

    Public Sub New()
        ' With the invariant culture, numbers format with a point, which is how expected strings
        ' such as "12.3т" and "1:6.6" are written.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Drawing.Sheets.Add(New Sheet)
        App.ActiveDocument = Drawing
        ' The drawing has one sheet and is already active when the add-in is activated. The add-in
        ' is then subscribed to this host's events before any test raises them.
        Server.Activate(New ApplicationAddInSite With {.Application = App}, True)
    End Sub

    Private Shared Function Part(ByVal Material As String, ByVal Mass As Double) As PartDocument
        Part = New PartDocument
        Part.ComponentDefinition.Material.Name = Material
        Part.ComponentDefinition.MassProperties.Mass = Mass
    End Function

    ''' <summary>
    ''' FullFileName is Name &amp; ".ipt", so the default view refers to "VIEW1.ipt". Passing
    ''' Nothing for Model leaves ReferencedDocument empty, as for a model that is not open.
    ''' </summary>
    Private Sub AddView(ByVal Model As Document, ByVal Scale As Double, Optional ByVal Name As String = "VIEW1")
        Drawing.Sheets(1).DrawingViews.Add(New DrawingView With {.Name = Name, .Scale = Scale,
            .ReferencedFile = New FileDescriptor With {.FullFileName = Name & ".ipt", .ReferencedDocument = Model}})
    End Sub

    ''' <summary>
    ''' Stands for the host activating the drawing. Most tests seed properties before this call and
    ''' read them after it.
    ''' </summary>
    Private Sub Open()
        App.ApplicationEvents.RaiseOnActivateDocument(Drawing, EventTimingEnum.kAfter, New NameValueMap)
    End Sub

    ''' <summary>A context as the host hands to OnChange; with a command, four entries, the fourth an array naming it first.</summary>
    Private Shared Function Context(ByVal InternalName As String, Optional ByVal Command As String = Nothing) As NameValueMap
        Context = New NameValueMap
        Context.Add("InternalName", InternalName)
        If Command IsNot Nothing Then
            Context.Add("DisplayName", InternalName)
            Context.Add("Source", "")
            ' The command name is the only element of the array, so it is also its first.
            Context.Add("Commands", New String() {Command})
        End If
    End Function

    ''' <summary>
    ''' Every change uses kShapeEditCmdType; the tests vary only the timing and the context.
    ''' </summary>
    Private Sub Change(ByVal BeforeOrAfter As EventTimingEnum, ByVal Context As NameValueMap)
        Drawing.DocumentEvents.RaiseOnChange(CommandTypesEnum.kShapeEditCmdType, BeforeOrAfter, Context)
    End Sub

    Private Sub Terminate(ByVal CommandName As String)
        App.CommandManager.UserInputEvents.RaiseOnTerminateCommand(CommandName, New NameValueMap)
    End Sub

    ''' <summary>
    ''' KeyedCollection throws KeyNotFoundException for a missing name, so reading a property also
    ''' asserts that the add-in created it.
    ''' </summary>
    Private Function Value(ByVal Name As String) As Object
        Return Drawing.PropertySets.Item(4).Item(Name).Value
    End Function

    ''' <summary>
    ''' Add throws ArgumentException if the name is already in the set, so this seeds only
    ''' properties that are not yet there, before Open.
    ''' </summary>
    Private Sub SetValue(ByVal Name As String, ByVal Value As Object)
        Drawing.PropertySets.Item(4).Add(Value, Name)
    End Sub

    ''' <summary>
    ''' "x" marks a value the test then expects the add-in to replace or clear.
    ''' </summary>
    Private Sub Fill(ByVal ParamArray Names() As String)
        For Each Name As String In Names
            SetValue(Name, "x")
        Next
    End Sub

    Private Sub AssertCleared(ByVal ParamArray Names() As String)
        For Each Name As String In Names
            Assert.Equal("", Value(Name))
        Next
    End Sub

    <Fact>
    Public Sub OpeningADrawingOfAPartFillsTheUserDefinedSet()
        AddView(Part("Ab|Cd|Efg", 12345), 0.4)
        Open()
        ' The eight are FirstSheet, UserMass, RollingMaterial, MaterialUpLine, MaterialDownLine,
        ' MaterialLine, SingleMaterial and UserScale.
        Assert.Equal(8, Drawing.PropertySets.Item(4).Count)
        Assert.Equal("Ab", Value("RollingMaterial"))
        Assert.Equal("Cd", Value("MaterialUpLine"))
        Assert.Equal("Efg", Value("MaterialDownLine"))
        Assert.Equal("____", Value("MaterialLine"))
        Assert.Equal("", Value("SingleMaterial"))
        ' 12345 kg is 12.345 t, expected as "12.3т".
        Assert.Equal("12.3т", Value("UserMass"))
    End Sub

    <Fact>
    Public Sub TestPropertiesTellsWhetherAllEightAreThere()
        Dim Ressurect As New clsRessurectProperties
        SetValue("UserMass", "")
        ' The test checks False before ResurrectPropereties and True after it.
        Assert.False(Ressurect.TestProperties())
        Ressurect.ResurrectPropereties()
        Assert.True(Ressurect.TestProperties())
    End Sub

    <Fact>
    Public Sub OpeningADrawingWithoutAViewClearsTheSet()
        ' FirstSheet is not filled, yet it is asserted empty below, so the add-in must create it
        ' as well.
        Fill("UserMass", "RollingMaterial", "MaterialUpLine", "MaterialDownLine", "MaterialLine", "SingleMaterial", "UserScale")
        Open()
        AssertCleared("FirstSheet", "UserMass", "RollingMaterial", "MaterialUpLine", "MaterialDownLine", "MaterialLine", "SingleMaterial", "UserScale")
    End Sub

    <Fact>
    Public Sub OpeningADrawingOfAnAssemblySetsTheMassAndClearsTheMaterial()
        Dim Assembly As New AssemblyDocument
        Assembly.ComponentDefinition.MassProperties.Mass = 456.78
        AddView(Assembly, 1)
        Fill("RollingMaterial", "MaterialUpLine", "MaterialDownLine", "SingleMaterial")
        Open()
        ' 456.78 is expected as "456" with no "т", unlike the 12345 of the first test.
        Assert.Equal("456", Value("UserMass"))
        AssertCleared("RollingMaterial", "MaterialUpLine", "MaterialDownLine", "SingleMaterial")
    End Sub

    <Fact>
    Public Sub OpeningADrawingOfAnotherKindClearsTheMassAndTheMaterial()
        ' A presentation document is neither a part nor an assembly.
        AddView(New Document(DocumentTypeEnum.kPresentationDocumentObject), 1)
        Fill("UserMass", "RollingMaterial", "MaterialUpLine", "MaterialDownLine", "SingleMaterial")
        Open()
        AssertCleared("UserMass", "RollingMaterial", "MaterialUpLine", "MaterialDownLine", "SingleMaterial")
    End Sub

    <Fact>
    Public Sub OpeningADrawingOpensAModelThatIsNotOpen()
        ' The model is registered under "VIEW1.ipt", the name AddView gives by default. Because
        ' the view carries no ReferencedDocument, the values can only come through Documents.Open.
        App.Documents.Files("VIEW1.ipt") = Part("Сталь", 5)
        AddView(Nothing, 1)
        Open()
        Assert.Equal("5", Value("UserMass"))
        ' "Сталь" has no separator, so it goes whole into SingleMaterial.
        Assert.Equal("Сталь", Value("SingleMaterial"))
    End Sub

    <Fact>
    Public Sub ALeftDrawingIsNoLongerAnswered()
        AddView(Part("A", 5), 1)
        Open()
        ' After deactivation, both a second counted sheet and a placed base view would otherwise
        ' fill FirstSheet and UserScale, as the tests below show.
        App.ApplicationEvents.RaiseOnDeactivateDocument(Drawing, EventTimingEnum.kBefore, New NameValueMap)
        Drawing.Sheets.Add(New Sheet)
        Change(EventTimingEnum.kAfter, Context("NewDrawingSheet"))
        Terminate("DrawingBaseViewCmd")
        AssertCleared("FirstSheet", "UserScale")
    End Sub

    <Fact>
    Public Sub FirstSheetIsSetWhenTwoOrMoreSheetsCount()
        Open()
        Drawing.Sheets.Add(New Sheet)
        ' The excluded sheet does not count, so there are two counted sheets and FirstSheet
        ' becomes "1".
        Drawing.Sheets.Add(New Sheet With {.ExcludeFromCount = True})
        Change(EventTimingEnum.kAfter, Context("NewDrawingSheet"))
        Assert.Equal("1", Value("FirstSheet"))
        ' RemoveAt is 0-based, so this drops the second sheet, leaving one counted sheet and the
        ' excluded one.
        Drawing.Sheets.RemoveAt(1)
        Change(EventTimingEnum.kAfter, Context("DeleteSheet"))
        Assert.Equal("", Value("FirstSheet"))
        ' Item is 1-based, so this is the excluded sheet. Counting it makes two counted sheets
        ' again.
        Drawing.Sheets(2).ExcludeFromCount = False
        Change(EventTimingEnum.kAfter, Context("ChangeSheetProperties"))
        Assert.Equal("1", Value("FirstSheet"))
    End Sub

    <Fact>
    Public Sub EditingPropertiesRefreshesTheScaleAndTheModel()
        Dim Model As PartDocument = Part("A", 5)
        AddView(Model, 2)
        Open()
        Model.ComponentDefinition.MassProperties.Mass = 50
        Change(EventTimingEnum.kAfter, Context("PropertyEdit", "PropertyEdit"))
        ' Scale 2 gives "2:1"; the mass edited from 5 to 50 after Open is picked up too.
        Assert.Equal("2:1", Value("UserScale"))
        Assert.Equal("50", Value("UserMass"))
    End Sub

    <Fact>
    Public Sub PlacingABaseViewSetsTheScaleAndTheModel()
        Open()
        AddView(Part("A", 5), 0.15)
        Terminate("DrawingBaseViewCmd")
        ' Scale 0.15 gives 1 / 0.15 = 6.666…, expected as "1:6.6".
        Assert.Equal("1:6.6", Value("UserScale"))
        Assert.Equal("5", Value("UserMass"))
    End Sub

    <Fact>
    Public Sub EditingAViewRefreshesTheScaleAlone()
        Dim Model As PartDocument = Part("A", 5)
        AddView(Model, 1)
        Open()
        Drawing.Sheets(1).DrawingViews(1).Scale = 2
        Model.ComponentDefinition.MassProperties.Mass = 50
        ' Both scale and mass changed, but after this command only the scale is expected to
        ' follow.
        Terminate("DrawingViewEditCtxCmd")
        Assert.Equal("2:1", Value("UserScale"))
        Assert.Equal("5", Value("UserMass"))
        ' Removes the only view (0-based). The next command is expected to leave "2:1" as it was.
        Drawing.Sheets(1).DrawingViews.RemoveAt(0)
        Terminate("DrawingViewEditCtxCmd")
        Assert.Equal("2:1", Value("UserScale"))
    End Sub

    ''' <summary>
    ''' Mirrors the host's order: a before-timed DeleteViews change, then the view goes (0-based
    ''' Index), then the delete command ends.
    ''' </summary>
    Private Sub DeleteView(ByVal Index As Integer)
        Change(EventTimingEnum.kBefore, Context("DeleteViews", "DeleteViews"))
        Drawing.Sheets(1).DrawingViews.RemoveAt(Index)
        Terminate("AppDeleteCmd")
    End Sub

    <Fact>
    Public Sub DeletingViewsFollowsTheFirstView()
        AddView(Part("A", 5), 1, "VIEW1")
        AddView(Part("B", 50), 2, "VIEW2")
        AddView(Part("C", 500), 3, "VIEW3")
        Open()
        ' Index 2 removes VIEW3, not the first view, and UserScale is expected empty.
        DeleteView(2)
        Assert.Equal("", Value("UserScale"))
        ' Removing VIEW1 makes VIEW2 first, so its mass 50 and scale 2 are expected.
        DeleteView(0)
        Assert.Equal("50", Value("UserMass"))
        Assert.Equal("2:1", Value("UserScale"))
        ' With no views left, the model values and the scale are expected empty.
        DeleteView(0)
        AssertCleared("UserMass", "SingleMaterial", "UserScale")
    End Sub

    ''' <summary>
    ''' Worked rows: 123567 kg is 123.567 t, expected "123т"; 45.67 is expected "45.6"; 4.567 is
    ''' expected "4.56".
    ''' </summary>
    <Theory>
    <InlineData(123567, "123т")>
    <InlineData(12375, "12.3т")>
    <InlineData(456.78, "456")>
    <InlineData(45.67, "45.6")>
    <InlineData(4.567, "4.56")>
    <InlineData(0.4562, "0.457")>
    Public Sub UserMassIsTheMassTruncated(ByVal Mass As Double, ByVal Expected As String)
        AddView(Part("A", Mass), 1)
        Open()
        Assert.Equal(Expected, Value("UserMass"))
    End Sub

    ''' <summary>
    ''' A backslash splits like "|" in the first row. "Ab|Cd|" leaves DownLine empty, and in each
    ''' split row MaterialLine is one underscore longer than the longer of UpLine and DownLine.
    ''' Three separators leave the name whole in SingleMaterial.
    ''' </summary>
    <Theory>
    <InlineData("Ab\Cd|Efg", "Ab", "Cd", "Efg", "____", "")>
    <InlineData("Abc|Cde|Ef", "Abc", "Cde", "Ef", "____", "")>
    <InlineData("Ab|Cd|", "Ab", "Cd", "", "___", "")>
    <InlineData("A|B|C|D", "", "", "", "", "A|B|C|D")>
    Public Sub AMaterialWithTwoSeparatorsIsSplit(ByVal Material As String, ByVal Rolling As String, ByVal UpLine As String,
                                                 ByVal DownLine As String, ByVal Line As String, ByVal Whole As String)
        ' Seeding "x" makes the empty values in the last row show clearing, not just absence.
        Fill("RollingMaterial", "MaterialUpLine", "MaterialDownLine", "MaterialLine")
        AddView(Part(Material, 1), 1)
        Open()
        Assert.Equal({Rolling, UpLine, DownLine, Line, Whole},
                     {Value("RollingMaterial"), Value("MaterialUpLine"), Value("MaterialDownLine"), Value("MaterialLine"), Value("SingleMaterial")})
    End Sub

    ''' <summary>
    ''' The typed marks survive opening, placing a base view and deleting. An empty value is no mark
    ''' and is filled: mass 5 as "5", material "A", and scale 0.5 as "1:2".
    ''' </summary>
    <Theory>
    <InlineData("_", "_", "_", "_")>
    <InlineData("-", "-", "-", "-")>
    <InlineData("__", "__", "__", "__")>
    <InlineData(" См. лист 2 ", " См. лист 2 ", " См. лист 2 ", " См. лист 2 ")>
    <InlineData("", "5", "A", "1:2")>
    Public Sub AValueTheUserMarkedStays(ByVal Typed As String, ByVal Mass As String, ByVal Material As String, ByVal Scale As String)
        SetValue("UserMass", Typed)
        SetValue("SingleMaterial", Typed)
        SetValue("UserScale", Typed)
        AddView(Part("A", 5), 0.5)
        Open()
        Terminate("DrawingBaseViewCmd")
        Terminate("AppDeleteCmd")
        Assert.Equal({Mass, Material, Scale}, {Value("UserMass"), Value("SingleMaterial"), Value("UserScale")})
    End Sub
End Class
