Imports System.Globalization
Imports System.Threading
Imports Inventor
Imports Xunit

' Every test drives the add-in through the one running host of the process.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class AddPropertiesServerTests
    Private ReadOnly App As New Application
    Private ReadOnly Drawing As New DrawingDocument
    Private ReadOnly Server As New AddPropertiesServer

    Public Sub New()
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Drawing.Sheets.Add(New Sheet)
        App.ActiveDocument = Drawing
        Server.Activate(New ApplicationAddInSite With {.Application = App}, True)
    End Sub

    Private Shared Function Part(ByVal Material As String, ByVal Mass As Double) As PartDocument
        Part = New PartDocument
        Part.ComponentDefinition.Material.Name = Material
        Part.ComponentDefinition.MassProperties.Mass = Mass
    End Function

    Private Sub AddView(ByVal Model As Document, ByVal Scale As Double, Optional ByVal Name As String = "VIEW1")
        Drawing.Sheets(1).DrawingViews.Add(New DrawingView With {.Name = Name, .Scale = Scale,
            .ReferencedFile = New FileDescriptor With {.FullFileName = Name & ".ipt", .ReferencedDocument = Model}})
    End Sub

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
            Context.Add("Commands", New String() {Command})
        End If
    End Function

    Private Sub Change(ByVal BeforeOrAfter As EventTimingEnum, ByVal Context As NameValueMap)
        Drawing.DocumentEvents.RaiseOnChange(CommandTypesEnum.kShapeEditCmdType, BeforeOrAfter, Context)
    End Sub

    Private Sub Terminate(ByVal CommandName As String)
        App.CommandManager.UserInputEvents.RaiseOnTerminateCommand(CommandName, New NameValueMap)
    End Sub

    Private Function Value(ByVal Name As String) As Object
        Return Drawing.PropertySets.Item(4).Item(Name).Value
    End Function

    Private Sub SetValue(ByVal Name As String, ByVal Value As Object)
        Drawing.PropertySets.Item(4).Add(Value, Name)
    End Sub

    <Fact>
    Public Sub OpeningADrawingOfAPartFillsTheUserDefinedSet()
        AddView(Part("Ab|Cd|Efg", 12345), 0.4)
        Open()
        Assert.Equal(8, Drawing.PropertySets.Item(4).Count)
        Assert.Equal("Ab", Value("RollingMaterial"))
        Assert.Equal("Cd", Value("MaterialUpLine"))
        Assert.Equal("Efg", Value("MaterialDownLine"))
        Assert.Equal("____", Value("MaterialLine"))
        Assert.Equal("", Value("SingleMaterial"))
        Assert.Equal("12.3т", Value("UserMass"))
    End Sub

    <Fact>
    Public Sub TestPropertiesTellsWhetherAllEightAreThere()
        Dim Ressurect As New clsRessurectProperties
        SetValue("UserMass", "")
        Assert.False(Ressurect.TestProperties())
        Ressurect.ResurrectPropereties()
        Assert.True(Ressurect.TestProperties())
    End Sub
End Class
