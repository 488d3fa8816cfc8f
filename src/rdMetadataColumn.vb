' Wraps a column element and fills it from a database column description. The two-argument
' constructor merges the database column, then writes defaults only for attributes still missing,
' so stored settings survive. Merging from another metadata column copies its settings. Merging
' from a database column refreshes the name and the type-based values and fills gaps.
Option Strict On
Option Explicit On

Imports MetadataProviders
Imports System.Xml

Public Class rdMetadataColumn
    Inherits rdMetadataBase

#Region " METADATA BASE CLASS PROPERTIES "
    Public Property ColumnName As String
        Get
            Return GetString("ColumnName")
        End Get
        Set(value As String)
            SetString("ColumnName", value)
        End Set
    End Property
    Public Property FriendlyName As String
        Get
            Return GetString("FriendlyName")
        End Get
        Set(value As String)
            SetString("FriendlyName", value)
        End Set
    End Property

    Public Property DataType As String
        Get
            Return GetString("DataType")
        End Get
        Set(value As String)
            SetString("DataType", value)
        End Set
    End Property

    Public Property Format As String
        Get
            Return GetString("Format")
        End Get
        Set(value As String)
            SetString("Format", value)
        End Set
    End Property

    Public Property Alignment As String
        Get
            Return GetString("Alignment")
        End Get
        Set(value As String)
            SetString("Alignment", value)
        End Set
    End Property

    Public Property NoSorting As Boolean
        Get
            Return GetBoolean("NoSorting")
        End Get
        Set(value As Boolean)
            SetBoolean("NoSorting", value)
        End Set
    End Property

    Public Property NoGrouping As Boolean
        Get
            Return GetBoolean("NoGrouping")
        End Get
        Set(value As Boolean)
            SetBoolean("NoGrouping", value)
        End Set
    End Property

    Public Property NoAggregation As Boolean
        Get
            Return GetBoolean("NoAggregation")
        End Get
        Set(value As Boolean)
            SetBoolean("NoAggregation", value)
        End Set
    End Property

    Public Property NoFiltering As Boolean
        Get
            Return GetBoolean("NoFiltering")
        End Get
        Set(value As Boolean)
            SetBoolean("NoFiltering", value)
        End Set
    End Property

    Public Property ValuesForFilter As String
        Get
            Return GetString("ValuesForFilter")
        End Get
        Set(value As String)
            SetString("ValuesForFilter", value)
        End Set
    End Property

    Public Property LinkURL As String
        Get
            Return GetString("LinkURL")
        End Get
        Set(value As String)
            SetString("LinkURL", value)
        End Set
    End Property

    Public Property FrameID As String
        Get
            Return GetString("FrameID")
        End Get
        Set(value As String)
            SetString("FrameID", value)
        End Set
    End Property

    Public Property SecurityRightID As String
        Get
            Return GetString("SecurityRightID")
        End Get
        Set(value As String)
            SetString("SecurityRightID", value)
        End Set
    End Property

    Public Property InitiallyVisible As Boolean
        Get
            Return GetBoolean("InitiallyVisible")
        End Get
        Set(value As Boolean)
            SetBoolean("InitiallyVisible", value)
        End Set
    End Property

    Public Property HideColumn As Boolean
        Get
            Return GetBoolean("HideColumn")
        End Get
        Set(value As Boolean)
            SetBoolean("HideColumn", value)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Wraps an existing element without changing its attributes. Change events stay off for
    ''' columns.
    ''' </summary>
    Public Sub New(ByVal eleCol As XmlElement)
        MyBase.New(eleCol)
    End Sub

    ''' <summary>
    ''' Writes defaults only for absent attributes: InitiallyVisible becomes True, the other flags
    ''' False and the text settings empty. NoGrouping is not listed because MergeColumn runs first
    ''' in the constructor and sets it whenever it is absent.
    ''' </summary>
    Private Sub SetDefaults()
        If (Not Element.HasAttribute("NoFiltering")) Then
            NoFiltering = False
        End If
        If (Not Element.HasAttribute("NoAggregation")) Then
            NoAggregation = False
        End If
        If (Not Element.HasAttribute("NoSorting")) Then
            NoSorting = False
        End If
        If (Not Element.HasAttribute("Alignment")) Then
            Alignment = ""
        End If
        If (Not Element.HasAttribute("FrameID")) Then
            FrameID = ""
        End If
        If (Not Element.HasAttribute("HideColumn")) Then
            HideColumn = False
        End If
        If (Not Element.HasAttribute("InitiallyVisible")) Then
            InitiallyVisible = True
        End If
        If (Not Element.HasAttribute("LinkURL")) Then
            LinkURL = ""
        End If
        If (Not Element.HasAttribute("SecurityRightID")) Then
            SecurityRightID = ""
        End If
        If (Not Element.HasAttribute("ValuesForFilter")) Then
            ValuesForFilter = ""
        End If
    End Sub

    Public Sub New(ByVal eleCol As XmlElement, ByVal col As DataBaseColumn)
        MyBase.New(eleCol)
        MergeColumn(col)
        SetDefaults()
    End Sub

    ''' <summary>
    ''' An empty stored name matches only a database column whose name is null or empty. Otherwise
    ''' the comparison is ordinal and case-sensitive, so Amount does not match amount. A null column
    ''' never matches.
    ''' </summary>
    Public Function Matches(ByVal col As DataBaseColumn) As Boolean
        If (col Is Nothing) Then Return False
        If (String.IsNullOrEmpty(ColumnName)) Then
            Return String.IsNullOrEmpty(col.name)
        End If
        Return ColumnName.Equals(col.name)
    End Function

    ''' <summary>
    ''' Copies thirteen settings from the other column, while Alignment and FrameID keep this
    ''' element's values.
    ''' </summary>
    Public Sub MergeColumn(ByVal col As rdMetadataColumn)
        ColumnName = col.ColumnName
        DataType = col.DataType
        Format = col.Format
        FriendlyName = col.FriendlyName
        HideColumn = col.HideColumn
        InitiallyVisible = col.InitiallyVisible
        LinkURL = col.LinkURL
        NoAggregation = col.NoAggregation
        NoFiltering = col.NoFiltering
        NoGrouping = col.NoGrouping
        NoSorting = col.NoSorting
        SecurityRightID = col.SecurityRightID
        ValuesForFilter = col.ValuesForFilter
    End Sub
    Public Sub MergeColumn(ByVal col As DataBaseColumn)
        'update "dynamic" attributes
        ColumnName = col.name
        ' The category comes from the database type. DataType and Format are reset together only
        ' when the category changed or no Format is stored, so an edited Format survives a
        ' re-merge with the same category.
        Dim sCategory As String = GetAGDataCategory(col.dataType)
        If (Not sCategory.Equals(DataType) OrElse Not Element.HasAttribute("Format")) Then
            'Reset everything
            DataType = sCategory
            Format = DataCatToColumnFormat(DataType)
        End If
        ' NoGrouping is chosen only when the attribute is absent, and this method never overwrites
        ' a stored value. A missing native type means no grouping; otherwise the native type's
        ' name decides.
        If (Not Element.HasAttribute("NoGrouping")) Then
            'Regard null as unsupported type
            If (col.nativeType Is Nothing) Then
                NoGrouping = True
            Else
                NoGrouping = GetDefaultNoGrouping(col.nativeType.ToString)
            End If
        End If

        ' FriendlyName and Alignment are filled only when empty. Alignment is derived from
        ' DataType after any reset above.
        If (String.IsNullOrEmpty(FriendlyName)) Then FriendlyName = GetFriendlyName(col.name)
        If (String.IsNullOrEmpty(Alignment)) Then Alignment = GetDefaultAlignment(DataType)
    End Sub

End Class
