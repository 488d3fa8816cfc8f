' Turns database column names into display labels, builds database metadata providers from
' connection XML, and maps type codes and table types to the program's category strings. It also
' reads, writes and pretty-saves XML attributes. GenFriendlyNamePref keeps its options in shared
' fields, so MetadataUtility.GetFriendlyName, which goes through one lazily created instance, uses
' whatever options were last set anywhere. MetadataUtility.CreateProvider reads the connection
' type from the element, then hands off to the overload that builds the provider and attaches the
' element and its connection string. XmlHelper's typed getters and setters all funnel through
' GetString and SetString, and SetString holds the change-callback logic.
Imports System.Text.RegularExpressions
Imports MetadataProviders

''' <summary>
''' One text-replacement rule for GenFriendlyNamePref: ID is the text to look for and Value is what
''' replaces it.
''' </summary>
Public Class StringListPair
  Public Property ID As String
  Public Property Value As String
  Public Property Explanation As String = String.Empty
End Class

''' <summary>
''' Options are shared fields, so setting them on any instance or through the class changes the
''' output of every instance, including MetadataUtility's default namer.
''' </summary>
Public Class GenFriendlyNamePref
  Public Shared bCamelCase As Boolean = True
  Public Shared bReplaceStart As Boolean = False
  Public Shared bReplaceAny As Boolean = False
  Public Shared bCopyDbNames As Boolean = False
  ''' <summary>
  ''' Both lists are iterated with a StringListPair loop variable, so every element must be a
  ''' StringListPair or the loop throws an invalid cast.
  ''' </summary>
  Public Shared alReplaceTextStart As ArrayList = Nothing
  Public Shared alReplaceTextAny As ArrayList = Nothing

  ''' <summary>
  ''' Steps run in a fixed order: strip "public.", start replacements, anywhere replacements,
  ''' camel-case splitting, underscores to spaces, title case per word, then GetValidLabel. Nothing
  ''' or "" returns "" at once. Example with defaults: "order_date" has no capitals to split,
  ''' becomes "order date", then "Order Date".
  ''' </summary>
  Public Function GetFriendlyName(ByVal sColumnName As String) As String
    If String.IsNullOrEmpty(sColumnName) Then Return String.Empty

    Dim sName As String = sColumnName

    ' Replace removes every occurrence of "public.", not only the leading one, once the name
    ' starts with it.
    If sName.StartsWith("public.") Then
      sName = sName.Replace("public.", "")
    End If


    ' With all three options off, the replacements and camel splitting are skipped, but underscore
    ' conversion, title casing and label cleanup still run.
    If Not bCamelCase AndAlso Not bReplaceStart AndAlso Not bReplaceAny Then
      GoTo SkipBlock
    End If


    'Replace reserved words
    Dim d As StringListPair
    If bReplaceStart AndAlso Not IsNothing(alReplaceTextStart) Then
      For Each d In alReplaceTextStart
        ' Only a match at the current start is replaced, and rules run in list order on the
        ' already-changed name, so one rule can expose a prefix for the next. Example: rule ID
        ' "tbl_" with Value "" turns "tbl_Orders" into "Orders".
        If Not String.IsNullOrEmpty(d.ID) AndAlso sName.StartsWith(d.ID) Then
          sName = d.Value & sName.Substring(d.ID.Length)
        End If
      Next
    End If

    'Replace reserved words
    If bReplaceAny AndAlso Not IsNothing(alReplaceTextAny) Then
      ' Anywhere rules run after the start rules, each on the result of the one before, and
      ' replace every occurrence.
      For Each d In alReplaceTextAny
        If Not String.IsNullOrEmpty(d.ID) Then
          sName = sName.Replace(d.ID, d.Value)
        End If
      Next
    End If

    'Use camel case
    If bCamelCase Then

      'UO to u o
      ' (?<!^)                is the NOT Start of line anchor
      ' (?=[A-Z])             is the FOLLOWED by Capital Letter lookahead
      'split on these places
      'Protein ID -> Protein I D
      Dim rCamel As New Regex("(?<!^)(?=[A-Z])")
      ' Splits before each capital except the first character. "ProteinID" yields "Protein", "I",
      ' "D".
      Dim strCamelsLtrs As String() = rCamel.Split(sName)


      Dim CurrentWord As String = ""
      Dim bPreviousLetterIsCapitalized As Boolean = False

      CurrentWord = ""

      'Add spaces to Capitals
      Dim Ltr As String
      For Each Ltr In strCamelsLtrs
        Ltr = Ltr.Trim()
        If String.IsNullOrEmpty(Ltr) Then Continue For
        ' A piece equal to its upper-case form is a capital run or a piece with no letters. Such
        ' pieces are treated as capitals.
        If Ltr.ToUpper() = Ltr Then
          If bPreviousLetterIsCapitalized Then
            ' Trimming the trailing space joins consecutive capitals into one word. For
            ' "ProteinID": "Protein " then "Protein I " then "Protein ID ".
            CurrentWord = CurrentWord.Trim()
          End If
          CurrentWord = CurrentWord & Ltr & " "
          bPreviousLetterIsCapitalized = True
        Else
          CurrentWord = CurrentWord & Ltr & " "
          bPreviousLetterIsCapitalized = False
        End If
      Next
      sName = CurrentWord.Trim()
    End If

SkipBlock:

    'Replace underscore with spaces
    sName = sName.Replace("_", " ").Replace("  ", " ")

    ' sName is only reassigned after every word is rebuilt, so an exception here leaves the
    ' underscore-step value in place.
    Try
      Dim strWords() As String = sName.Split(" "c)
      For n As Integer = 0 To strWords.Length - 1
        If strWords(n).Length = 0 Then Continue For
        ' Each word is lower-cased and its first character upper-cased. Acronyms therefore lose
        ' their capitals: "Protein ID" ends as "Protein Id".
        strWords(n) = strWords(n).ToLower()
        Dim arLower As Char() = strWords(n).ToCharArray()
        arLower(0) = Char.ToUpper(arLower(0))
        strWords(n) = New String(arLower)
      Next
      sName = String.Join(" ", strWords)
    Catch ex As Exception
    End Try

    ' The name is trimmed before cleanup, but the cleaned label is not trimmed again.
    Return GetValidLabel(sName.Trim)
  End Function

  ''' <summary>
  ''' Deletes every run of word characters, hyphens, apostrophes and spaces that ends in a word
  ''' character. Each leftover character is then replaced by a space everywhere in the original.
  ''' Example: "Price ($)" leaves "($)", so the result is "Price" followed by four spaces.
  ''' </summary>
  Private Shared Function GetValidLabel(ByVal sColumnName As String) As String
    Dim sReturnValue As String = sColumnName
    Dim sPotentialProblems As String = Regex.Replace(sColumnName, "[\w-'\s]*\w[\s]*", "")
    Dim cProblem As Char

    For Each cProblem In sPotentialProblems.ToCharArray()
      sReturnValue = sReturnValue.Replace(cProblem, " ")
    Next

    Return sReturnValue
  End Function
End Class

Public Class MetadataUtility

  ''' <summary>
  ''' Returns Nothing when the element is Nothing, when DatabaseConnection.Create returns Nothing,
  ''' or when the type has no provider case below.
  ''' </summary>
  Shared Function CreateProvider(eleConnection As Xml.XmlElement) As IDataBaseProvider
    If eleConnection Is Nothing Then Return Nothing

    Dim connection = DatabaseConnection.Create(eleConnection, False)
    If connection Is Nothing Then Return Nothing

    Return CreateProvider(connection.dbConnectionType, eleConnection)
  End Function

  ''' <summary>
  ''' Each supported ConnectionType gets a new provider. Any other type returns Nothing before the
  ''' element and connection string are attached.
  ''' </summary>
  Shared Function CreateProvider(connType As ConnectionType, eleConnection As Xml.XmlElement) As IDataBaseProvider
    Dim provider As IDataBaseProvider
    Select Case connType
      Case ConnectionType._1010Data
        provider = New _1010DataBaseProvider()
      Case ConnectionType.DataHub
        provider = New DataHubDataBaseProvider()
      Case ConnectionType.DB2
        provider = New DB2DataBaseProvider()
      Case ConnectionType.IBMiSeries
        provider = New ISeriesDataBaseProvider()
      Case ConnectionType.MySQL
        provider = New MySqlDataBaseProvider()
      Case ConnectionType.Oracle
        provider = New OracleDataBaseProvider()
      Case ConnectionType.PostgreSql
        provider = New PostgreSqlDataBaseProvider()
      Case ConnectionType.Redshift
        provider = New RedshiftDataBaseProvider()
      Case ConnectionType.SqlServer
        provider = New SqlServerDataBaseProvider()
      Case ConnectionType.Vertica
        provider = New VerticaDataBaseProvider()
      Case ConnectionType.OpenEdge
        provider = New OpenEdgeDataBaseProvider()
      Case Else
        Return Nothing
    End Select

    provider.ConnectionElement = eleConnection
    ' The connection string comes from rdDataProvider using the same element, so the provider's
    ' element and string describe the same connection.
    provider.ConnectionString = New rdDataProvider().GetConnectionString(eleConnection, False)

    Return provider
  End Function

  Public Shared Function GetFriendlyName(name As String) As String
    Return _defaultNamer.GetFriendlyName(name)
  End Function

  Private Shared __defaultNamer As GenFriendlyNamePref
  ''' <summary>
  ''' Created on first use and reused afterwards. Its output still follows the shared
  ''' GenFriendlyNamePref options at call time.
  ''' </summary>
  Private Shared ReadOnly Property _defaultNamer() As GenFriendlyNamePref
    Get
      If __defaultNamer Is Nothing Then
        __defaultNamer = New GenFriendlyNamePref()
      End If
      Return __defaultNamer
    End Get
  End Property

  ''' <summary>
  ''' Takes the category strings produced by GetAGDataCategory. Text and any unknown category get an
  ''' empty format.
  ''' </summary>
  Public Shared Function DataCatToColumnFormat(DataCategory As String) As String
    Dim format As String
    Select Case DataCategory
      Case "Text"
        format = ""
      Case "Boolean"
        format = "True/False"
      Case "Number"
        format = "General Number"
      Case "Date"
        format = "Short Date"
      Case "DateTime"
        format = "General Date"
      Case Else
        format = ""
    End Select
    Return format
  End Function

  ''' <summary>
  ''' Only "Number" gets an alignment, "Right"; everything else returns "" so the default alignment
  ''' applies.
  ''' </summary>
  Public Shared Function GetDefaultAlignment(DataCategory As String) As String
    Select Case DataCategory
      Case "Number"
        Return "Right"
      Case Else
        Return ""
    End Select
  End Function


  ''' <summary>
  ''' The integer is compared against OleDbType values. Types not listed, such as binary ones, keep
  ''' the starting value "Text".
  ''' </summary>
  Public Shared Function GetAGDataCategory(_oleDbType As Integer) As String
    Dim sAgDataType As String = "Text"
    Select Case _oleDbType
      Case OleDbType.Date
        sAgDataType = "Date"
      Case OleDbType.Filetime, OleDbType.DBDate, OleDbType.DBTime, OleDbType.DBTimeStamp
        sAgDataType = "DateTime"
      Case OleDbType.BSTR, OleDbType.Guid, OleDbType.Char, OleDbType.WChar,
           OleDbType.VarChar, OleDbType.LongVarChar, OleDbType.VarWChar, OleDbType.LongVarWChar
        sAgDataType = "Text"
      Case OleDbType.Boolean
        sAgDataType = "Boolean"
      Case OleDbType.SmallInt, OleDbType.Integer, OleDbType.Single, OleDbType.Double, OleDbType.Currency,
           OleDbType.Decimal, OleDbType.TinyInt, OleDbType.UnsignedTinyInt, OleDbType.UnsignedSmallInt,
           OleDbType.UnsignedInt, OleDbType.BigInt, OleDbType.UnsignedBigInt, OleDbType.Numeric, OleDbType.VarNumeric
        sAgDataType = "Number"
    End Select
    Return sAgDataType
  End Function

  ''' <summary>
  ''' Access maps to "SQLCE" and OLEDB to "OTHER". Any type without a case falls back to
  ''' "SQLSERVER", the same as the starting value.
  ''' </summary>
  Public Shared Function GetDBTypeString(dbType As DatabaseType) As String
    Dim dbTypeString As String = "SQLSERVER"
    Select Case dbType
      Case DatabaseType.Access
        dbTypeString = "SQLCE"
      Case DatabaseType.DB2
        dbTypeString = "DB2"
      Case DatabaseType.Vertica
        dbTypeString = "VERTICA"
      Case DatabaseType.MySql
        dbTypeString = "MYSQL"
      Case DatabaseType.Oracle
        dbTypeString = "ORACLE"
      Case DatabaseType.SqlServer
        dbTypeString = "SQLSERVER"
      Case DatabaseType.PostgreSql
        dbTypeString = "POSTGRESQL"
      Case DatabaseType.Redshift
        dbTypeString = "REDSHIFT"
      Case DatabaseType.OLEDB
        dbTypeString = "OTHER"
      Case DatabaseType.DataHub
        dbTypeString = "DATAHUB"
      Case Else
        dbTypeString = "SQLSERVER"
    End Select
    Return dbTypeString
  End Function

  ''' <summary>
  ''' Lowercase native type names without size suffixes, matched exactly by GetDefaultNoGrouping.
  ''' Repeated entries only cost an extra comparison.
  ''' </summary>
  Private Shared ReadOnly NativeDataTypesNotGroupableByDefault As String() = {"binary", "varbinary", "image", "cursor", "hierarchyid",
    "sql_variant", "xml", "table", "byte[]", "ntext", "clob", "nclob", "raw", "longraw", "blob", "bfile", "xmltype",
    "enum", "set", "longblob", "mediumblob", "longtext", "tinyblob", "varbinary", "bytea",
    "point", "line", "lseg", "box", "path", "polygon", "circle", "inet", "cidr", "macaddr", "tsvector", "tsquery", "uuid", "uniqueidentifier", "guid",
    "int", "decimal", "float", "bigint", "byte", "ubyte", "smallint", "tinyint", "money", "smallmoney", "real",
    "number", "integer", "decimal", "float", "numeric", "real", "mediumint", "binary_float", "binary_double",
    "serial", "bigserial", "double", "int4", "int2", "int32", "int16", "int64", "uint4", "uint2", "uint32", "uint16", "uint64", "float8", "float4"}

  ''' <summary>
  ''' The input must not be Nothing. It is lower-cased and cut at the first "(", so "DECIMAL(18,2)"
  ''' becomes "decimal" and returns True, while "VARCHAR(50)" becomes "varchar" and returns False.
  ''' </summary>
  Public Shared Function GetDefaultNoGrouping(sNativeDataType As String) As Boolean
    sNativeDataType = sNativeDataType.ToLowerInvariant()
    If sNativeDataType.Contains("(") Then
      sNativeDataType = sNativeDataType.Split("("c)(0)
    End If
    For Each sText As String In NativeDataTypesNotGroupableByDefault
      If sNativeDataType = sText Then Return True
    Next
    Return False
  End Function

  Public Shared Function GetTables(dbConn As DatabaseConnection, dataProvider As MetadataProviders.IDataBaseProvider) As List(Of TableInfo)
    Dim sSchema As String = dataProvider.GetDefaultSchema()
    Dim sSchemaName As String = ""
    ' Rows come from the provider's schema table. The filter keeps only tables and views, so other
    ' object types never reach the list.
    Dim dt = dataProvider.GetSchemaTable()
    Dim dv As DataView = dt.DefaultView
    dv.RowFilter = "TABLE_TYPE IN ('TABLE','VIEW')"
    Dim sTabSchemaHeader As String = Nothing
    Dim arTables As New List(Of TableInfo)(dv.Count)

    For Each drv As DataRowView In dv

      ' The schema column name is probed once, on the first row, because the schema table uses
      ' either "TABLE_SCHEMA" or "TABLE_SCHEM". When neither exists, every table is treated as
      ' having no schema.
      If sTabSchemaHeader Is Nothing Then
        If drv.Row.Table.Columns.Contains("TABLE_SCHEMA") Then
          sTabSchemaHeader = "TABLE_SCHEMA"
        ElseIf drv.Row.Table.Columns.Contains("TABLE_SCHEM") Then
          sTabSchemaHeader = "TABLE_SCHEM"
        Else
          sTabSchemaHeader = String.Empty
        End If
      End If
      ' Surrounding whitespace and double quotes are removed from the table name before it is
      ' compared or qualified.
      Dim sTable As String = CStr(drv("TABLE_NAME")).Trim().Trim(""""c)
      Dim sTableType As String = CStr(drv("TABLE_TYPE")).Trim()

      If sTabSchemaHeader.Length > 0 Then
        sSchemaName = drv(sTabSchemaHeader).ToString()
      Else
        sSchemaName = String.Empty
      End If

      Dim ti = New TableInfo()
      ti.DefaultSchema = sSchema

      ' Schema-less, default-schema and "dbo" objects keep the bare name, as does a name already
      ' holding "schema.". Example: default "public" with row schema "sales" and table "orders"
      ' gives "sales.orders". Schema "dbo" gives "orders" with an empty ObjectSchema.
      If sSchemaName = String.Empty OrElse sSchemaName = sSchema OrElse sSchemaName = "dbo" OrElse sTable.Contains(sSchemaName & ".") Then

        If sSchemaName <> "dbo" Then
          ti.ObjectSchema = sSchemaName
        Else
          ti.ObjectSchema = ""
        End If
        ti.ObjectName = sTable
        ti.QualifiedName = sTable
      Else
        ti.ObjectSchema = sSchemaName
        ti.ObjectName = sSchemaName & "." & sTable
        ti.QualifiedName = sSchemaName & "." & sTable
      End If

      ti.ObjectType = sTableType
      arTables.Add(ti)
    Next
    Return arTables
  End Function

  ''' <summary>
  ''' Same cleanup as GenFriendlyNamePref.GetValidLabel: characters outside the accepted word runs
  ''' become spaces.
  ''' </summary>
  Private Shared Function GetValidLabel(ByVal sColumnName As String) As String
    Dim sReturnValue As String = sColumnName
    Dim sPotentialProblems As String = Regex.Replace(sColumnName, "[\w-'\s]*\w[\s]*", "")
    Dim cProblem As Char

    For Each cProblem In sPotentialProblems.ToCharArray()
      sReturnValue = sReturnValue.Replace(cProblem, " ")
    Next

    Return sReturnValue
  End Function

  Public Shared Function IsFriendlyNameValid(ByVal sName As String) As Boolean
    ' Wrapping in « » anchors the pattern to the whole name. A valid name has optional leading
    ' spaces or dashes, then a word character, then no braces, angle brackets, backslash, period,
    ' double quote or guillemets. "Order Total" passes; "Order.Total" and "" fail.
    Return Text.RegularExpressions.Regex.IsMatch("«" & sName & "»", "«[\s-_]*\w[^{}<>\\\.""«»]*»")
  End Function

  ''' <summary>
  ''' The match ignores case, using the invariant culture, and unknown types pass through unchanged.
  ''' GetTableType is its inverse, so "view" gives "V" and back gives "VIEW". Input must not be
  ''' Nothing.
  ''' </summary>
  Public Shared Function TableTypeToAbbreviation(sTableType As String) As String
    Select Case sTableType.ToUpper(Globalization.CultureInfo.InvariantCulture)

      Case "TABLE"
        Return "U"
      Case "VIEW"
        Return "V"
      Case "VIRTUALVIEW"
        Return "VV"
      Case "PROCEDURE"
        Return "SP"
      Case "FUNCTION"
        Return "F"
      Case Else
        Return sTableType
    End Select
  End Function

  ''' <summary>
  ''' Reverse of TableTypeToAbbreviation. Unknown abbreviations are returned exactly as given.
  ''' </summary>
  Public Shared Function GetTableType(sTableTypeAbbreviation As String) As String
    Select Case sTableTypeAbbreviation.ToUpper(Globalization.CultureInfo.InvariantCulture)

      Case "U"
        Return "TABLE"
      Case "V"
        Return "VIEW"
      Case "VV"
        Return "VIRTUALVIEW"
      Case "SP"
        Return "PROCEDURE"
      Case "F"
        Return "FUNCTION"
      Case Else
        Return sTableTypeAbbreviation
    End Select
  End Function
End Class

Public Class XmlHelper
  Public Const IndentChars As String = vbTab

#Region "Changing Handler"
  ''' <summary>
  ''' A before-change handler returning False vetoes the change in SetString. The after-change
  ''' handler runs only once the value is written.
  ''' </summary>
  Public Delegate Function OnBeforeChange(sAttribute As String, sPrev As String, sNew As String) As Boolean
  Public Delegate Sub OnAfterChange(sAttribute As String, sPrev As String, sNew As String)
#End Region

#Region "Value Conversion"
  ''' <summary>
  ''' Only the exact, case-sensitive text "True" is true, so "true", "1" and Nothing give False.
  ''' BooleanToString writes the matching form.
  ''' </summary>
  Public Shared Function StringToBoolean(booleanText As String) As Boolean
    If booleanText Is Nothing OrElse Not booleanText.Equals("True") Then Return False
    Return True
  End Function

  Public Shared Function BooleanToString(booleanValue As Boolean) As String
    If booleanValue Then Return "True" Else Return "False"
  End Function

  ''' <summary>
  ''' DateTime.MinValue stands for "no date" on a missing, empty or unparsable value. Parsing uses
  ''' the current culture.
  ''' </summary>
  Public Shared Function StringToDateTime(dateTimeText As String) As DateTime
    If String.IsNullOrEmpty(dateTimeText) Then Return DateTime.MinValue
    Dim dtReturn As DateTime
    If Not DateTime.TryParse(dateTimeText, dtReturn) Then Return DateTime.MinValue
    Return dtReturn
  End Function

  Public Shared Function DateTimeToString(dateTimeValue As DateTime) As String
    ' MinValue maps back to Nothing, so SetDate with MinValue removes the attribute. Other dates
    ' use the sortable pattern without fractional seconds or offset.
    If dateTimeValue.Equals(DateTime.MinValue) Then Return Nothing
    Return dateTimeValue.ToString("s") ' Round-trip Date/Time Pattern

  End Function
#End Region

#Region "Getter"
  Public Shared Function GetBoolean(eleElement As Xml.XmlElement, attrName As String) As Boolean
    ' GetAttribute returns "" for a missing attribute, which reads as False.
    Return StringToBoolean(eleElement.GetAttribute(attrName))
  End Function

  Public Shared Function GetDate(eleElement As Xml.XmlElement, attrName As String) As DateTime
    Return StringToDateTime(eleElement.GetAttribute(attrName))
  End Function

  Public Shared Function GetString(eleElement As Xml.XmlElement, attrName As String) As String
    Return GetString(eleElement, attrName, Nothing)
  End Function

  ''' <summary>
  ''' A missing attribute gives defaultValue, while a present but empty attribute gives "".
  ''' </summary>
  Public Shared Function GetString(eleElement As Xml.XmlElement, attrName As String, defaultValue As String) As String
    If Not eleElement.HasAttribute(attrName) Then Return defaultValue
    Return eleElement.GetAttribute(attrName)
  End Function
#End Region

#Region "Setter"
  Public Shared Function SetBoolean(eleElement As Xml.XmlElement, attrName As String, value As Boolean) As Boolean
    Return SetBoolean(eleElement, attrName, value, Nothing, Nothing)
  End Function
  Public Shared Function SetBoolean(eleElement As Xml.XmlElement, attrName As String, value As Boolean,
                                    fnBeforeChange As OnBeforeChange, fnAfterChange As OnAfterChange) As Boolean
    Return SetString(eleElement, attrName, XmlHelper.BooleanToString(value), fnBeforeChange, fnAfterChange)
  End Function

  Public Shared Function SetDate(eleElement As Xml.XmlElement, attrName As String, value As DateTime) As Boolean
    Return SetDate(eleElement, attrName, value, Nothing, Nothing)
  End Function

  Public Shared Function SetDate(eleElement As Xml.XmlElement, attrName As String, value As DateTime,
                                 fnBeforeChange As OnBeforeChange, fnAfterChange As OnAfterChange) As Boolean
    Return SetString(eleElement, attrName, XmlHelper.DateTimeToString(value), fnBeforeChange, fnAfterChange)
  End Function

  Public Shared Function SetString(eleElement As Xml.XmlElement, attrName As String, value As String) As Boolean
    Return SetString(eleElement, attrName, value, Nothing, Nothing)
  End Function

  Public Shared Function SetString(eleElement As Xml.XmlElement, attrName As String, value As String,
                                   fnBeforeChange As OnBeforeChange, fnAfterChange As OnAfterChange) As Boolean


    ' Callbacks are involved only if at least one is supplied. Otherwise the else branch writes
    ' directly.
    If Not (fnBeforeChange Is Nothing AndAlso fnAfterChange Is Nothing) Then

      Dim sPrev = XmlHelper.GetString(eleElement, attrName)

      If value Is Nothing Then
        ' An unchanged value, including a missing attribute set to Nothing, returns True without
        ' calling either callback. A missing attribute set to "" counts as a change.
        If sPrev Is Nothing Then Return True
      Else
        If sPrev IsNot Nothing AndAlso sPrev.Equals(value) Then
          Return True
        End If
      End If
      ' A veto returns False and leaves the attribute untouched.
      If fnBeforeChange IsNot Nothing Then If Not fnBeforeChange.Invoke(attrName, sPrev, value) Then Return False
      ' Passing no callbacks sends this call straight to the direct-write branch.
      XmlHelper.SetString(eleElement, attrName, value, Nothing, Nothing) 'Local Redefine to avoid infinate loop recursion
      If fnAfterChange IsNot Nothing Then fnAfterChange(attrName, sPrev, value)

    Else
      If value Is Nothing Then
        ' Nothing means remove, so callers clear an attribute by setting it to Nothing.
        eleElement.RemoveAttribute(attrName)
      Else
        eleElement.SetAttribute(attrName, value)
      End If
    End If

    Return True
  End Function

  ''' <summary>
  ''' Returns Nothing for a Nothing node list. Otherwise it returns one T per node, in node order.
  ''' </summary>
  Public Shared Function CreateList(Of T As rdMetadataBase)(items As Xml.XmlNodeList) As List(Of T)
    If items Is Nothing Then
      Return Nothing
    End If

    Dim listAsObject As List(Of T) = New List(Of T)(items.Count)
    For Each eleClass As Object In items
      ' T must have a public constructor taking the node as its one argument; Activator throws
      ' when none matches.
      listAsObject.Add(CType(Activator.CreateInstance(GetType(T), New Object() {eleClass}), T))
    Next
    Return listAsObject
  End Function
#End Region

#Region "Xml File"
  ''' <summary>
  ''' Only the declaration, when it is the first child, and the root element are written. Other
  ''' top-level nodes are left out.
  ''' </summary>
  Public Shared Sub SaveFormattedXml(xmlDoc As Xml.XmlDocument, sFilename As String)
    Dim bWriteDeclaration As Boolean
    Dim oEncoding As System.Text.Encoding

    If xmlDoc.FirstChild IsNot Nothing AndAlso xmlDoc.FirstChild.NodeType = Xml.XmlNodeType.XmlDeclaration Then
      ' The file is written in the encoding named by the declaration. Without a declaration, or
      ' with one that names no encoding, it is UTF-8, which writes a byte order mark.
      Dim sEncoding As String = DirectCast(xmlDoc.FirstChild, Xml.XmlDeclaration).Encoding
      oEncoding = If(sEncoding = "", System.Text.Encoding.UTF8, System.Text.Encoding.GetEncoding(sEncoding))
      bWriteDeclaration = True
    Else
      oEncoding = System.Text.Encoding.UTF8
      bWriteDeclaration = False
    End If

    ' Missing parent folders are created first, because StreamWriter fails on a path whose
    ' directory does not exist.
    Dim sDir As String = IO.Path.GetDirectoryName(sFilename)
    If Not String.IsNullOrEmpty(sDir) AndAlso Not IO.Directory.Exists(sDir) Then
      IO.Directory.CreateDirectory(sDir)
    End If

    Using sw As New IO.StreamWriter(sFilename, False, oEncoding)
      If bWriteDeclaration Then sw.WriteLine(xmlDoc.FirstChild.OuterXml)
      repoFormatChildRecursive(sw, xmlDoc.DocumentElement, String.Empty, IndentChars)
      sw.Close()
    End Using
  End Sub

  'Modify to sort attributes in alphabetical order
  Private Shared Sub repoFormatChildRecursive(ByRef sw As IO.StreamWriter, ByRef elem As Xml.XmlElement, space As String, repoFriendlyChildSpace As String)
    ' Writes one element and recurses into its child elements, indenting each level by one more
    ' repoFriendlyChildSpace. Attributes are emitted in SortedList key order, one per line.
    Dim oSortAttributes As New SortedList(elem.Attributes.Count)
    Dim attrb As Xml.XmlAttribute = Nothing
    Dim subspace As String = space & repoFriendlyChildSpace

    ' The three IDE bookkeeping attributes are never saved. All other attributes are keyed by name
    ' for sorting.
    For Each attrb In elem.Attributes
      Select Case attrb.Name
        Case "rdIdeTreeNodeText"
        Case "rdIdeID"
        Case "IdeDisplayStatus"
        Case Else
          oSortAttributes.Add(attrb.Name, attrb)
      End Select
    Next

    sw.Write(space)
    sw.Write("<")
    sw.Write(elem.Name)
    For Each attrb In oSortAttributes.Values
      sw.WriteLine()
      sw.Write(subspace)
      ' Values are escaped with SecurityElement.Escape, so &, <, >, " and ' are written as
      ' entities.
      sw.Write(String.Format("{0}=""{1}""", attrb.Name, System.Security.SecurityElement.Escape(attrb.Value)))
    Next

    ' With attributes, the closing bracket goes on its own line, indented like the attributes when
    ' children follow and like the element when it self-closes. Example: <a z="1" b="2"/> at root
    ' is written as "<a", a tab then b="2", a tab then z="1", and "/>".
    If oSortAttributes.Count > 0 Then
      sw.WriteLine()
      If elem.HasChildNodes Then
        sw.Write(subspace)
      Else
        sw.Write(space)
      End If
    End If

    If Not elem.HasChildNodes Then
      sw.WriteLine("/>")
    Else
      sw.WriteLine(">")

      ' Only element children are written. Text, CDATA and comment children are dropped, so an
      ' element holding only text is saved as an empty open and close pair.
      For Each child As Xml.XmlNode In elem.ChildNodes
        If TypeOf child Is Xml.XmlElement Then
          repoFormatChildRecursive(sw, DirectCast(child, Xml.XmlElement), subspace, repoFriendlyChildSpace)
        End If
      Next
      sw.WriteLine(String.Format("{0}</{1}>", space, elem.Name))
    End If

  End Sub
#End Region

End Class
