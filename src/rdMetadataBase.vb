' Base wrapper that exposes one XML element's attributes as typed values through XmlHelper. Writes
' pass the two change callbacks only while EnableChangeEvents is True. The callbacks are bound to
' the overridable OnBeforeChange and OnAfterChange, so a subclass sees every typed write. Events
' start off, and a subclass turns them on after construction.
Option Strict On
Option Explicit On

Imports System.Xml

Public Class rdMetadataBase
    ''' <summary>
    ''' Created on the first read of State and kept afterwards.
    ''' </summary>
    Private _state As rdState
    Private _eleElement As XmlElement
    Private _enableChangeEvents As Boolean
    Private _sLastError As String
    ''' <summary>
    ''' Nothing while change events are off, so XmlHelper then receives no hooks.
    ''' </summary>
    Private fnBeforeChange As XmlHelper.OnBeforeChange
    Private fnAfterChange As XmlHelper.OnAfterChange

    Public ReadOnly Property State As rdState
        Get
            If _state Is Nothing Then
                _state = New rdState()
            End If
            Return _state
        End Get
    End Property

    Public Property Element As XmlElement
        Get
            Return _eleElement
        End Get
        Protected Set(ByVal value As XmlElement)
            _eleElement = value
        End Set
    End Property

    Public ReadOnly Property OwnerDocument As XmlDocument
        Get
            Return Element.OwnerDocument
        End Get
    End Property

    Public ReadOnly Property DocumentElement As XmlElement
        Get
            Return OwnerDocument.DocumentElement
        End Get
    End Property

    ''' <summary>
    ''' True binds both delegates to this instance's overridable hooks. False clears them, so later
    ''' writes skip validation and the after-change work.
    ''' </summary>
    Public Property EnableChangeEvents As Boolean
        Get
            Return _enableChangeEvents
        End Get
        Set(ByVal value As Boolean)
            _enableChangeEvents = value
            If (value) Then
                fnBeforeChange = New XmlHelper.OnBeforeChange(AddressOf OnBeforeChange)
                fnAfterChange = New XmlHelper.OnAfterChange(AddressOf OnAfterChange)
            Else
                fnBeforeChange = Nothing
                fnAfterChange = Nothing
            End If
        End Set
    End Property

    Public Property sLastError As String
        Get
            Return _sLastError
        End Get
        Set(value As String)
            _sLastError = value
        End Set
    End Property

    Public Sub New(ByVal ele As XmlElement)
        Element = ele
        fnBeforeChange = Nothing
        fnAfterChange = Nothing
    End Sub

    ''' <summary>
    ''' Unlike GetString, this reads the attribute directly from XmlElement, which returns an empty
    ''' string when the attribute is absent.
    ''' </summary>
    Public Overridable Function GetAttribute(sAttribute As String) As String
        Return Element.GetAttribute(sAttribute)
    End Function

    Public Overridable Function GetString(sAttribute As String) As String
        Return GetString(sAttribute, Nothing)
    End Function
    Public Overridable Function GetString(sAttribute As String, sDefaultValue As String) As String
        Return XmlHelper.GetString(Element, sAttribute, sDefaultValue)
    End Function
    Public Overridable Function GetBoolean(sAttribute As String) As Boolean
        Return XmlHelper.GetBoolean(Element, sAttribute)
    End Function
    Public Overridable Function GetDate(sAttribute As String) As Date
        Return XmlHelper.GetDate(Element, sAttribute)
    End Function

    Public Overridable Function SetString(sAttribute As String, sValue As String) As Boolean
        Return XmlHelper.SetString(Element, sAttribute, sValue, fnBeforeChange, fnAfterChange)
    End Function
    Public Overridable Sub SetBoolean(sAttribute As String, bValue As Boolean)
        XmlHelper.SetBoolean(Element, sAttribute, bValue, fnBeforeChange, fnAfterChange)
    End Sub
    Public Overridable Sub SetDate(sAttribute As String, dtValue As Date)
        XmlHelper.SetDate(Element, sAttribute, dtValue, fnBeforeChange, fnAfterChange)
    End Sub

    Public Function HasAttribute(sAttribute As String) As Boolean
        Return Element.HasAttribute(sAttribute)
    End Function

    ''' <summary>
    ''' The default accepts every change. A subclass returns False to refuse a write and leaves the
    ''' reason in sLastError.
    ''' </summary>
    Public Overridable Function OnBeforeChange(sAttribute As String, sPrev As String, sNew As String) As Boolean
        Return True
    End Function
    Public Overridable Sub OnAfterChange(sAttribute As String, sPrev As String, sNew As String)
        'NO-OP
    End Sub

    ''' <summary>
    ''' Detaches the element from its parent, so the element must still be attached.
    ''' </summary>
    Public Overridable Sub Remove()
        Element.ParentNode.RemoveChild(Element)
    End Sub

    ''' <summary>
    ''' Ignores the builder argument and forwards to the two-argument SetString, which still
    ''' dispatches to any override.
    ''' </summary>
    Public Overridable Function SetString(sAttribute As String, sValue As String, rdMetaBuilder As rdMetaBuilder) As Boolean
        Return SetString(sAttribute, sValue)
    End Function


End Class
