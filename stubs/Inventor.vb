' A plain stand-in for the CAD host's object model, which is not here and is not rebuilt. It holds
' only the members that the add-in calls and what the host's part (the example, the tests) needs to
' build a drawing and raise the events. It computes nothing: the host's part gives it the values.
Imports System.Collections.ObjectModel

Namespace Inventor
    Public Enum DocumentTypeEnum
        kPartDocumentObject
        kAssemblyDocumentObject
        kDrawingDocumentObject
        kPresentationDocumentObject
    End Enum
    Public Enum EventTimingEnum
        kBefore
        kAfter
    End Enum
    Public Enum HandlingCodeEnum
        kEventNotHandled
    End Enum
    Public Enum CommandTypesEnum
        kShapeEditCmdType
    End Enum

    Public Interface ApplicationAddInServer
        Sub Activate(ByVal AddInSiteObject As ApplicationAddInSite, ByVal FirstTime As Boolean)
        Sub Deactivate()
        ReadOnly Property Automation() As Object
        Sub ExecuteCommand(ByVal CommandID As Integer)
    End Interface
    Public Class ApplicationAddInSite
        Public Application As Application
    End Class

    ''' <summary>The running host. It registers itself as running when it is created.</summary>
    Public Class Application
        Public ActiveDocument As Document
        Public ReadOnly Documents As New Documents
        Public ReadOnly ApplicationEvents As New ApplicationEvents
        Public ReadOnly CommandManager As New CommandManager
        Public Sub New()
            Running("Inventor.Application") = Me
        End Sub
    End Class
    ''' <summary>The models the host holds, by full file name.</summary>
    Public Class Documents
        Public ReadOnly Files As New Dictionary(Of String, Document)
        ''' <summary>
        ''' Reads no file and ignores OpenVisible. It returns the model put in Files under that
        ''' exact name, and an unknown name throws KeyNotFoundException, where the host would load
        ''' the file from disk.
        ''' </summary>
        Public Function Open(ByVal FullFileName As String, ByVal OpenVisible As Boolean) As Document
            Return Files(FullFileName)
        End Function
    End Class
    Public Class CommandManager
        Public ReadOnly UserInputEvents As New UserInputEvents
    End Class

    Public Class _Document
        Public ReadOnly DocumentType As DocumentTypeEnum
        Public ReadOnly Sheets As New OneBasedCollection(Of Sheet)
        Public Sub New(ByVal DocumentType As DocumentTypeEnum)
            Me.DocumentType = DocumentType
        End Sub
        ''' <summary>
        ''' Does nothing here, whereas the host's Update recomputes the document.
        ''' </summary>
        Public Sub Update()
        End Sub
    End Class
    Public Class Document
        Inherits _Document
        Public ReadOnly PropertySets As New PropertySets
        Public ReadOnly DocumentEvents As New DocumentEvents
        Public Sub New(ByVal DocumentType As DocumentTypeEnum)
            MyBase.New(DocumentType)
        End Sub
    End Class
    Public Class DrawingDocument
        Inherits Document
        Public Sub New()
            MyBase.New(DocumentTypeEnum.kDrawingDocumentObject)
        End Sub
    End Class
    Public Class PartDocument
        Inherits Document
        Public ReadOnly ComponentDefinition As New PartComponentDefinition
        Public Sub New()
            MyBase.New(DocumentTypeEnum.kPartDocumentObject)
        End Sub
    End Class
    Public Class AssemblyDocument
        Inherits Document
        Public ReadOnly ComponentDefinition As New ComponentDefinition
        Public Sub New()
            MyBase.New(DocumentTypeEnum.kAssemblyDocumentObject)
        End Sub
    End Class
    Public Class ComponentDefinition
        Public ReadOnly MassProperties As New MassProperties
    End Class
    Public Class PartComponentDefinition
        Inherits ComponentDefinition
        Public ReadOnly Material As New Material
    End Class
    Public Class Material
        Public Name As String
    End Class
    Public Class MassProperties
        ''' <summary>In kg.</summary>
        Public Property Mass As Double
    End Class

    ''' <summary>The four property sets of a document; the fourth is the user-defined one.</summary>
    Public Class PropertySets
        ''' <summary>
        ''' All four sets start empty, whereas the host's first three come with built-in properties.
        ''' </summary>
        Private ReadOnly Sets() As PropertySet = {New PropertySet, New PropertySet, New PropertySet, New PropertySet}
        Public ReadOnly Property Item(ByVal Index As Integer) As PropertySet
            Get
                Return Sets(Index - 1)
            End Get
        End Property
    End Class
    Public Class PropertySet
        Inherits KeyedCollection(Of String, [Property])
        Protected Overrides Function GetKeyForItem(ByVal item As [Property]) As String
            Return item.Name
        End Function
        Public Overloads Function Add(ByVal PropValue As Object, ByVal Name As String) As [Property]
            Dim oProperty As New [Property] With {.Name = Name, .Value = PropValue}
            Add(oProperty)
            Return oProperty
        End Function
    End Class
    Public Class [Property]
        Public Name As String
        Public Value As Object
    End Class

    ''' <summary>A collection whose Item counts from 1, as the host's collections do.</summary>
    Public Class OneBasedCollection(Of T)
        Inherits Collection(Of T)
        ''' <summary>
        ''' Only Item is shifted to count from 1. Add, RemoveAt and enumeration come from
        ''' Collection, so RemoveAt takes a 0-based index.
        ''' </summary>
        Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As T
            Get
                Return MyBase.Item(Index - 1)
            End Get
        End Property
    End Class
    Public Class Sheet
        Public ExcludeFromCount As Boolean
        Public ReadOnly DrawingViews As New OneBasedCollection(Of DrawingView)
    End Class
    Public Class DrawingView
        Public Name As String
        Public Scale As Double
        Public ReferencedFile As FileDescriptor
    End Class
    Public Class FileDescriptor
        Public FullFileName As String
        ''' <summary>Nothing while the model is not open.</summary>
        Public ReferencedDocument As Document
    End Class

    Public Class NameValueMap
        Private ReadOnly Names As New List(Of String)
        Private ReadOnly Values As New List(Of Object)
        Public ReadOnly Property Count() As Integer
            Get
                Return Names.Count
            End Get
        End Property
        ''' <summary>By 1-based position, or by name.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                If TypeOf Index Is String Then Return Values(Names.IndexOf(CStr(Index)))
                Return Values(CInt(Index) - 1)
            End Get
        End Property
        Public Sub Add(ByVal Name As String, ByVal Value As Object)
            Names.Add(Name)
            Values.Add(Value)
        End Sub
    End Class

    Public Class ApplicationEvents
        Public Event OnActivateDocument(ByVal DocumentObject As _Document, ByVal BeforeOrAfter As EventTimingEnum, ByVal Context As NameValueMap, ByRef HandlingCode As HandlingCodeEnum)
        Public Event OnDeactivateDocument(ByVal DocumentObject As _Document, ByVal BeforeOrAfter As EventTimingEnum, ByVal Context As NameValueMap, ByRef HandlingCode As HandlingCodeEnum)
        ''' <summary>
        ''' HandlingCode is passed as a fixed kEventNotHandled, so whatever a handler writes to it
        ''' is dropped, whereas the host reads it back after the event.
        ''' </summary>
        Public Sub RaiseOnActivateDocument(ByVal DocumentObject As _Document, ByVal BeforeOrAfter As EventTimingEnum, ByVal Context As NameValueMap)
            RaiseEvent OnActivateDocument(DocumentObject, BeforeOrAfter, Context, HandlingCodeEnum.kEventNotHandled)
        End Sub
        Public Sub RaiseOnDeactivateDocument(ByVal DocumentObject As _Document, ByVal BeforeOrAfter As EventTimingEnum, ByVal Context As NameValueMap)
            RaiseEvent OnDeactivateDocument(DocumentObject, BeforeOrAfter, Context, HandlingCodeEnum.kEventNotHandled)
        End Sub
    End Class
    Public Class DocumentEvents
        Public Event OnChange(ByVal ReasonsForChange As CommandTypesEnum, ByVal BeforeOrAfter As EventTimingEnum, ByVal Context As NameValueMap, ByRef HandlingCode As HandlingCodeEnum)
        Public Sub RaiseOnChange(ByVal ReasonsForChange As CommandTypesEnum, ByVal BeforeOrAfter As EventTimingEnum, ByVal Context As NameValueMap)
            RaiseEvent OnChange(ReasonsForChange, BeforeOrAfter, Context, HandlingCodeEnum.kEventNotHandled)
        End Sub
    End Class
    Public Class UserInputEvents
        Public Event OnTerminateCommand(ByVal CommandName As String, ByVal Context As NameValueMap)
        Public Sub RaiseOnTerminateCommand(ByVal CommandName As String, ByVal Context As NameValueMap)
            RaiseEvent OnTerminateCommand(CommandName, Context)
        End Sub
    End Class
End Namespace
