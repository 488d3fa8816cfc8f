' Handles the metadata builder's AJAX-style requests: ServiceRequest first checks that the builder
' is enabled and that the user holds the configured admin right, then picks one handler from the
' Command parameter. Connection and Metadata entries are edited directly as XmlDocument nodes of
' the settings file, while table, column and join edits go through an rdMetaBuilder loaded for one
' MetadataID. Each handler loads, changes and saves its own copy within the request, so nothing is
' kept between calls. Results go back either as plain "Key=value" text or as popup or alert
' scripts from rdScript. Request values put into XPath are quoted by sXPathLiteral, and metadata
' file paths are kept inside the _Metadata folder by sGetMetadataFilename.
Imports System.Web
Imports System.Xml
Imports System.Collections.Generic
Public Class rdUiService
	
	''' <summary>
	''' Captured once when the object is built, so every handler reads the request that was current
	''' at construction.
	''' </summary>
	Dim http As HttpContext = HttpContext.Current
	''' <summary>
	''' This initializer calls sGetPhysicalPath, which reads HttpContext.Current, so an instance can
	''' only be created while a request is active.
	''' </summary>
	Dim _sSettingsFilename As String = sGetPhysicalPath & "/_Definitions/_Settings.lgx"

	Public Sub ServiceRequest()
 
		' Both guards run before any command is read, so a disabled builder or a user without the
		' right cannot reach any handler. An unrecognised or missing Command falls through every
		' branch and writes nothing.
		If rdMetaBuilder.IsDisabled Then
			Throw new Exception(rdMetaBuilder.DisabledMessage)
		End If
		
		Dim sMetadataBuilderSecurityRight As String = _
			CStr(http.Application("rdConstant-MetadataAdminSecurityRightIDs"))

		' The right ID comes from application state under
		' rdConstant-MetadataAdminSecurityRightIDs, not from the request.
		If Not rdSecurity.UserHasRight(sMetadataBuilderSecurityRight) Then
			Throw new Exception("Not authorized, current user does Not have the required security right.")
		End If

		Dim sCommand As String = http.Request("Command") 

		If sCommand = "Undo" Then

			subUndo()

		ElseIf sCommand = "Redo" Then

			subRedo()

		ElseIf sCommand = "ConnectionSetValue" Then

			subConnectionSetValue()

		ElseIf sCommand = "AddConnection" Then

			subAddConnection()

		ElseIf sCommand = "RemoveConnection" Then

			subRemoveConnection()

		ElseIf sCommand = "ConnectionTest" Then

			subConnectionTest()

		ElseIf sCommand = "MetadataSetValue" Then

			subMetadataSetValue()

		ElseIf sCommand = "AddMetadata" Then

			subAddMetadata()

		ElseIf sCommand = "RemoveMetadata" Then

			subRemoveMetadata()

		ElseIf sCommand = "TableSetValue" Then

			subTableSetValue()

		ElseIf sCommand = "ColumnSetValue" Then

			subColumnSetValue()

		ElseIf sCommand = "AddTable" Then

			subAddTable()

		ElseIf sCommand = "RemoveTable" Then

			subRemoveTable()

		ElseIf sCommand = "JoinRelationSetValue" Then

			subJoinRelationSetValue()

		ElseIf sCommand = "JoinRelationDetailsSetValue" Then

			subJoinRelationDetailsSetValue()

		ElseIf sCommand = "AddJoin" Then

			subAddJoin
			
		ElseIf sCommand = "AddJoinDetails" Then
		
			subAddJoinDetails
  
		ElseIf sCommand = "RemoveJoin" Then

			subRemoveJoin

		ElseIf sCommand = "RemoveJoinDetails" Then

			subRemoveJoinDetails

		ElseIf sCommand = "CreateMetadata" or sCommand = "GetTablesFromSource" Then

			subLoadTablesFromSource
		
		ElseIf sCommand = "GetColumnsFromSource" Then

			subLoadColumnsFromSource

		Else if sCommand = "CompactMetadata" Then

			subCompactMetadata

		End If
	
	End Sub


	Private Sub subUndo()
		Dim sMetadataID As String = http.Request("MetadataID")
		' A missing MetadataID is passed on as an empty string rather than Nothing.
		If IsNothing(sMetadataID) Then sMetadataID = ""
		Dim objUndoRedo As new rdMetadataUndoRedo(sMetadataID)
		objUndoRedo.Undo
	End Sub

	Private Sub subRedo()
		Dim sMetadataID As String = http.Request("MetadataID")
		If IsNothing(sMetadataID) Then sMetadataID = ""
		Dim objUndoRedo As new rdMetadataUndoRedo(sMetadataID)
		objUndoRedo.Redo
	End Sub


	Private Sub subConnectionSetValue()

		Dim sConnectionID As String = http.Request("ConnectionID")
		Dim sAttribute As String = http.Request("Attribute")
		Dim sJavaScript As String
		' Value is required here: Trim is called on it directly, so the request must carry the
		' parameter. The result has surrounding whitespace removed before validation.
		Dim sValue As String = http.Request("Value").Trim

		If String.IsNullOrEmpty(sConnectionID) Then
			Throw new Exception("Missing parameter sConnectionID.")
		End If

		If String.IsNullOrEmpty(sAttribute) Then
			Throw new Exception("Missing parameter Attribute.")
		End If

		Dim objMetaBuilder As new rdMetaBuilder
		Dim objConnection As rdConnection = objMetaBuilder.FindConnection(sConnectionID)

		If IsNothing(objConnection) Then
			Throw new Exception("Cound not find Connection.")
		End If
		
		' Resetting to Nothing means the alert text can only come from what the validation call
		' leaves in sJavaScript.
		sJavaScript = Nothing
		' On a rejected value the client gets the alert plus RevertValue, the attribute's current
		' stored value, so the field can be put back. Settings are saved only when validation
		' passes.
		If Not objMetaBuilder.SetAttributeWithValidation(objConnection, sAttribute, sValue, sJavaScript) Then

			Dim dict As new Dictionary(Of String, String)(1)
			dict.Add("RevertValue", objConnection.GetString(sAttribute))

			rdScript.AjaxAlertResponse(sJavaScript, dict)

		Else
			objMetaBuilder.SaveSettings
		End If

	End Sub
	
	Private Sub subAddConnection()

		Dim xmlSettings As New Xml.XmlDocument
		xmlSettings.Load(_sSettingsFilename)

		' The Connections container is created under the document element if absent, so a settings
		' file without one still accepts a first connection.
		Dim eleConnections As XmlElement = xmlSettings.SelectSingleNode("/Setting/Connections")
		If IsNothing(eleConnections) Then
			eleConnections = xmlSettings.DocumentElement.AppendChild(xmlSettings.CreateElement("Connections"))
		End If

		Dim sConnectionID As String = Nothing
		Dim iAppendCount As Integer
		' Picks the first free ID: the first candidate has no suffix, then numbering starts at 2.
		' With Connection and Connection2 present, the loop stops at Connection3. The name
		' "Connection1" is never produced.
		For iAppendCount = 1 To 1000

			If iAppendCount = 1 Then
				sConnectionID = "Connection"
			Else
				sConnectionID = "Connection" & iAppendCount
			End If

			Dim eleExisting As XmlElement = _
				eleConnections.SelectSingleNode("Connection[@ID='" & sConnectionID & "']")

            If IsNothing(eleExisting) Then
                Exit For
            End If

		Next

		Dim eleConnection As XmlElement = eleConnections.AppendChild(xmlSettings.CreateElement("Connection"))
		eleConnection.SetAttribute("ID", sConnectionID)
		' New connections start with Type SqlServer; other attributes are left for
		' ConnectionSetValue.
		eleConnection.SetAttribute("Type", "SqlServer")

		XmlHelper.SaveFormattedXml(xmlSettings, _sSettingsFilename)

		' The client reads the generated ID from this plain-text reply.
		HttpContext.Current.Response.Write("ConnectionID=" & sConnectionID)

	End Sub

	Private Sub subRemoveConnection()

		Dim sConnectionID As String = http.Request("ConnectionID")

		If String.IsNullOrEmpty(sConnectionID) Then
			Throw new Exception("Missing parameter ConnectionID.")
		End If

		Dim xmlSettings As New Xml.XmlDocument
		xmlSettings.Load(_sSettingsFilename)

		' Remove the Connection from the settings file.

		Dim eleConnection As XmlElement = _
			xmlSettings.SelectSingleNode("Setting/Connections/Connection[@ID=" & sXPathLiteral(sConnectionID) & "]")

		If Not IsNothing(eleConnection) Then

			eleConnection.ParentNode.RemoveChild(eleConnection)
			XmlHelper.SaveFormattedXml(xmlSettings, _sSettingsFilename)

			' Delete any Metadata files that have been uploaded for this connection, unless another
			' connection still lists the same ID.

			For Each eleMetadata As XmlElement In eleConnection.SelectNodes("Metadata")
				' The removed element still holds its Metadata children, while the saved document
				' no longer contains it. This lookup therefore finds only other connections that
				' list the same ID, and their shared file is kept.
				If Not IsNothing(xmlSettings.SelectSingleNode("Setting/Connections/Connection/Metadata[@ID=" & sXPathLiteral(eleMetadata.GetAttribute("ID")) & "]")) Then Continue For
				' Both the path check and the delete are inside the Try, so a rejected ID or a
				' missing file is skipped and the loop goes on.
				Try
					Dim sMetadataFilename As String = sGetMetadataFilename(eleMetadata.GetAttribute("ID"))
					FileIO.FileSystem.DeleteFile(sMetadataFilename)
				Catch
				End Try
			Next

		End If

	End Sub

	Private Sub subConnectionTest()

		Dim sConnectionID As String = http.Request("ConnectionID")

		Dim objMetaBuilder As new rdMetaBuilder
		Dim objConnection As rdConnection = objMetaBuilder.FindConnection(sConnectionID)
		' Settings are saved after the test whenever TestConnection returns rather than throws.
		objConnection.TestConnection
		objMetaBuilder.SaveSettings

	End Sub


	Private Sub subMetadataSetValue()

		Dim sConnectionID As String = http.Request("ConnectionID")
		Dim sMetadataID As String = http.Request("MetadataID")
		Dim sAttribute As String = http.Request("Attribute")
		Dim sJavaScript As String
		Dim sValue As String = http.Request("Value").Trim

		If String.IsNullOrEmpty(sConnectionID) Then
			Throw new Exception("Missing parameter sConnectionID.")
		End If

		If String.IsNullOrEmpty(sMetadataID) Then
			Throw new Exception("Missing parameter MetadataID.")
		End If

		If String.IsNullOrEmpty(sAttribute) Then
			Throw new Exception("Missing parameter Attribute.")
		End If

		' The builder is loaded for the metadata, while the connection is matched by
		' FindConnectionMetadata from both IDs.
		Dim objMetaBuilder As rdMetaBuilder = new rdMetaBuilder(sMetadataID)
		sJavaScript = Nothing

		Dim blnSuccess As Boolean

		Dim objConnectionMetadata As rdConnectionMetadata = _
				objMetaBuilder.FindConnectionMetadata(sConnectionID, sMetadataID)

		' A missing entry is reported to the client as an alert instead of being thrown, and
		' nothing is saved.
		If objConnectionMetadata Is Nothing Then
			sJavaScript = "Could not find Metadata."
			blnSuccess = False
		Else
			blnSuccess = objMetaBuilder.SetAttributeWithValidation(objConnectionMetadata, sAttribute, sValue, sJavaScript) 
		End If

		If Not blnSuccess Then

			' Unlike the connection case, no RevertValue is sent back here.
			rdScript.AjaxAlertResponse(sJavaScript)

		Else
			objMetaBuilder.SaveSettings
		End If

	End Sub


	Private Sub subAddMetadata()

		Dim sConnectionID As String = http.Request("ConnectionID")

		If String.IsNullOrEmpty(sConnectionID) Then
			Throw new Exception("Missing parameter ConnectionID.")
		End If

		Dim xmlSettings As new Xml.XmlDocument
		xmlSettings.Load(_sSettingsFilename)

		Dim eleConnection As XmlElement = _
			xmlSettings.SelectSingleNode("Setting/Connections/Connection[@ID=" & sXPathLiteral(sConnectionID) & "]")
		
		If IsNothing(eleConnection) Then
			Throw new Exception("Connection element not found.")
		End If

		Dim sMetadataID As String = Nothing
		Dim sFriendlyName As String = Nothing

		Dim iAppendCount As Integer
		' For connection Sales, the first try is SalesMetadata / "Sales Metadata", then
		' SalesMetadata2 / "Sales Metadata 2". The file name depends only on the ID, so an ID
		' listed under any connection is taken.
		For iAppendCount = 1 To 1000

			If iAppendCount = 1 Then
				sMetadataID = eleConnection.GetAttribute("ID") & "Metadata"
				sFriendlyName = eleConnection.GetAttribute("ID") & " Metadata"
			Else
				sMetadataID = eleConnection.GetAttribute("ID") & "Metadata" & iAppendCount
				sFriendlyName = eleConnection.GetAttribute("ID") & " Metadata " & iAppendCount
			End If

			' The search spans every connection because the metadata file name is built from the
			' ID alone.
			Dim eleExisting As XmlElement = _
				xmlSettings.SelectSingleNode("Setting/Connections/Connection/Metadata[@ID=" & sXPathLiteral(sMetadataID) & "]")

			If IsNothing(eleExisting) Then
				Exit For
			End If

		Next

		' Now add the new Metadata element to the settings xml file.

		Dim eleMetadata As XmlElement = eleConnection.AppendChild(xmlSettings.CreateElement("Metadata"))
		eleMetadata.SetAttribute("ID", sMetadataID)
		eleMetadata.SetAttribute("MetadataName", sFriendlyName)
				
		' Now create a new metadata file. 
		
		Dim xmlMetadata As new Xml.XmlDocument
		' The new file starts as an empty Metadata root carrying the builder name and the running
		' assembly version.
		xmlMetadata.LoadXml("<Metadata />")
		xmlMetadata.DocumentElement.SetAttribute("MetadataBuilder","Garlanix Info Server Metadata Builder")
		xmlMetadata.DocumentElement.SetAttribute("BuilderVersion",System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())
		' The metadata file is written before the settings file. If the path check in
		' sGetMetadataFilename throws, for example for a connection ID containing "..\", the
		' settings are never saved with an entry that has no file.
		XmlHelper.SaveFormattedXml(xmlMetadata, sGetMetadataFilename(sMetadataID))

		XmlHelper.SaveFormattedXml(xmlSettings, _sSettingsFilename)

		' The client reads the generated ID from this plain-text reply.
		HttpContext.Current.Response.Write("MetadataID=" & sMetadataID)

	End Sub


	Private Sub subRemoveMetadata()

		Dim sConnectionID As String = http.Request("ConnectionID")
		Dim sMetadataID As String = http.Request("MetadataID")

		If String.IsNullOrEmpty(sConnectionID) Then
			Throw new Exception("Missing parameter ConnectionID.")
		End If

		If String.IsNullOrEmpty(sMetadataID) Then
			Throw new Exception("Missing parameter MetadataID.")
		End If

		Dim xmlSettings As Xml.XmlDocument = New Xml.XmlDocument
		xmlSettings.Load(_sSettingsFilename)

		' First remove the Metadata element from the settings file.

		Dim eleMetadata As XmlElement = _
			xmlSettings.SelectSingleNode("Setting/Connections/Connection[@ID=" & sXPathLiteral(sConnectionID) & _
				"]/Metadata[@ID=" & sXPathLiteral(sMetadataID) & "]")

		If Not IsNothing(eleMetadata) Then
			eleMetadata.ParentNode.RemoveChild(eleMetadata)
			XmlHelper.SaveFormattedXml(xmlSettings, _sSettingsFilename)

			' After removal, any remaining match means another connection still uses this ID and
			' therefore its file. The file is deleted only when none remains, and delete errors
			' are ignored.
			eleMetadata = _
				xmlSettings.SelectSingleNode("Setting/Connections/Connection/Metadata[@ID=" & sXPathLiteral(sMetadataID) & "]")
			If IsNothing(eleMetadata) Then
				Try
					Dim sMetadataFilename As String = sGetMetadataFilename(sMetadataID)
					FileIO.FileSystem.DeleteFile(sMetadataFilename)
				Catch
				End Try
		
			End If

		End If

	End Sub


	Private Sub subLoadColumnsFromSource()
		
		Dim blnSuccess As Boolean
		
		Dim sConnectionID As String = http.Request("ConnectionID")
		Dim sError As String
		Dim sMetadataID As String = http.Request("MetadataID")
		Dim sTableName As String = http.Request("TableName")
		Dim sPopupID As String

		If String.IsNullOrEmpty(sConnectionID) Then
			Throw new Exception("Missing parameter ConnectionID.")
		End If

		If String.IsNullOrEmpty(sMetadataID) Then
			Throw new Exception("Missing parameter MetadataID.")
		End If

		If String.IsNullOrEmpty(sTableName) Then
            Throw new Exception("Missing parameter TableName.")
		End If

		sError = Nothing
		' Exceptions from loading or merging are turned into an error message, so the client
		' always gets a popup rather than a failed request.
		Try
			Dim objMetaBuilder As rdMetaBuilder = New rdMetaBuilder(sMetadataID)
			blnSuccess = objMetaBuilder.MergeColumnsAndJoinsFromSource(sConnectionID, sTableName, sError)
		Catch ex As Exception
			sError = ex.Message
			blnSuccess = False
		End Try

		sPopupID = http.Request("PopupID")

		' Without a PopupID nothing is written back. With one, there are three outcomes: no error
		' gives "Success", an error with a true result gives "Success with Errors", and otherwise
		' "Error".
		If Not String.IsNullOrEmpty(sPopupID) Then
			If String.IsNullOrEmpty(sError) Then
				rdScript.AjaxPopupResponse(sPopupID, "Success", "Columns successfully retrieved from data source.")
			Else
				If blnSuccess = True Then
					rdScript.AjaxPopupResponse(sPopupID, "Success with Errors", sError)
				Else
					rdScript.AjaxPopupResponse(sPopupID, "Error", sError)
				End If
			End If
		End If

	End Sub

	Private Sub subLoadTablesFromSource()
		
		Dim blnSuccess As Boolean
		
		Dim sConnectionID As String = http.Request("ConnectionID")
		Dim sError As String
		Dim sMetadataID As String = http.Request("MetadataID")

		If String.IsNullOrEmpty(sConnectionID) Then
			Throw new Exception("Missing parameter ConnectionID.")
		End If

		If String.IsNullOrEmpty(sMetadataID) Then
			Throw new Exception("Missing parameter MetadataID.")
		End If

		sError = Nothing
		Try
			Dim objMetaBuilder As rdMetaBuilder = New rdMetaBuilder(sMetadataID)
			
			objMetaBuilder.MergeTablesFromSource(sConnectionID, sError)
            ' Any return without an exception counts as success, so messages that
            ' MergeTablesFromSource leaves in sError are shown as "Success with Errors".
            blnSuccess = True
				
		Catch ex As Exception
			sError = ex.Message
			blnSuccess = False
		End Try

		If String.IsNullOrEmpty(sError) Then
			' The popup ID is fixed here, unlike the column load, which takes it from the request.
			rdScript.AjaxPopupResponse("pupAjaxResponse", _
					"Success", "Tables, Columns, and Joins successfully retrieved from data source.")
		Else
			If blnSuccess = True Then
				rdScript.AjaxPopupResponse("pupAjaxResponse", "Success with Errors", sError)
			Else
				rdScript.AjaxPopupResponse("pupAjaxResponse", "Error", sError)
			End If
		End If

	End Sub

	Private Sub subTableSetValue()

		Dim sMetadataID As String = http.Request("MetadataID")
		Dim sTableName As String = http.Request("TableName")
		Dim sAttribute As String = http.Request("Attribute")
		Dim sValue As String = http.Request("Value").Trim
		Dim sError As String

		If String.IsNullOrEmpty(sMetadataID) Then
			Throw new Exception("Missing parameter MetadataID.")
		End If

		If String.IsNullOrEmpty(sAttribute) Then
			Throw new Exception("Missing parameter Attribute.")
		End If

		Dim objMetaBuilder As rdMetaBuilder = New rdMetaBuilder(sMetadataID)
		Dim asTableNames As String()

		' A single TableName takes precedence. Otherwise TableNames is split on "¿", so
		' "Orders¿Customers" yields two names. With neither, the request ends with no reply.
		If String.IsNullOrEmpty(sTableName) Then

			Dim sTableNames As String = http.Request("TableNames")
			If String.IsNullOrEmpty(sTableNames) Then
				Exit Sub
			End If

			asTableNames = sTableNames.Split("¿")

		Else

			ReDim asTableNames(0)
			asTableNames(0) = sTableName

		End If

		If objMetaBuilder.SetTableValues(asTableNames, sAttribute, sValue) Then
			sError = Nothing
		Else
			sError = objMetaBuilder.LastError
		End If

		' The metadata is saved whenever at least one table changed, even if others failed.
		If objMetaBuilder.iSuccessCnt > 0 Then
			objMetaBuilder.SaveMetadata
		End If

		' Nothing is written when there is no error. The table name is put in the title only when
		' one table was targeted and none succeeded.
		If Not String.IsNullOrEmpty(sError) Then
			If objMetaBuilder.iSuccessCnt > 0 Then
				rdScript.AjaxPopupResponse("pupAjaxResponse", "Success with Errors", sError)
			Else
				If asTableNames.Length = 1 Then
					rdScript.AjaxPopupResponse("pupAjaxResponse", String.Format("Error: Table {0}", asTableNames(0)), sError)
				Else
					rdScript.AjaxPopupResponse("pupAjaxResponse", "Error", sError)
				End If
			End If
		End If

	End Sub


	Private Sub subAddTable()

		Dim sMetadataID As String = http.Request("MetadataID")

		If String.IsNullOrEmpty(sMetadataID) Then
			Throw new Exception("Missing parameter MetadataID.")
		End If

		Dim objMetaBuilder As new rdMetaBuilder(sMetadataID)
		Dim objTable As rdMetadataTable = objMetaBuilder.NewTable
		objMetaBuilder.SaveMetadata

		' The client reads the name NewTable assigned from this plain-text reply.
		HttpContext.Current.Response.Write("TableName=" & objTable.TableName)

	End Sub


	Private Sub subRemoveTable()

		Dim sMetadataID As String = http.Request("MetadataID")
		Dim sTableName As String = http.Request("TableName")

		If String.IsNullOrEmpty(sMetadataID) Then
			Throw new Exception("Missing parameter MetadataID.")
		End If

		If String.IsNullOrEmpty(sTableName) Then
			Throw new Exception("Missing parameter TableName.")
		End If

		Dim objMetaBuilder As new rdMetaBuilder(sMetadataID)
		Dim eleTable As XmlElement = _
			objMetaBuilder._xmlMetadata.SelectSingleNode("Metadata/Table[@TableName=" & sXPathLiteral(sTableName) & "]")
		' An unknown table name is ignored without saving or replying.
		If Not IsNothing(eleTable) Then
			eleTable.ParentNode.RemoveChild(eleTable)
			objMetaBuilder.SaveMetadata
		End If

	End Sub


	Private Sub subColumnSetValue()

		Dim sMetadataID As String = http.Request("MetadataID")
		Dim sTableName As String = http.Request("TableName")
		Dim sColumnName As String = http.Request("ColumnName")
		Dim sAttribute As String = http.Request("Attribute")
		Dim sValue As String = http.Request("Value").Trim

		Dim sTableNames As String = http.Request("TableNames")
		Dim sColumnNames As String = http.Request("ColumnNames")

		If String.IsNullOrEmpty(sMetadataID) Then
			Throw new Exception("Missing parameter MetadataID.")
		End If

		If String.IsNullOrEmpty(sAttribute) Then
			Throw new Exception("Missing parameter Attribute.")
		End If

		Dim objMetaBuilder As new rdMetaBuilder(sMetadataID)

		' A single TableName and ColumnName pair takes precedence. Otherwise TableNames and
		' ColumnNames are both split on "¿" and passed as two arrays. If either list is missing,
		' the request ends unsaved.
		If Not String.IsNullOrEmpty(sTableName) Then

			If String.IsNullOrEmpty(sColumnName) Then
				Throw new Exception("Missing parameter ColumnName.")
			End If

			Dim objColumn As rdMetadataColumn = objMetaBuilder.FindColumn(sTableName,sColumnName)
			objMetaBuilder.SetMetadataValue(objColumn, sAttribute, sValue)
					
		Else

			If Not String.IsNullOrEmpty(sTableNames) Then
	
				If String.IsNullOrEmpty(sColumnNames) Then
					Exit Sub
				End If

				Dim asTableNames As String() = sTableNames.Split("¿")
				Dim asColumnnames As String() = sColumnNames.Split("¿")
				objMetaBuilder.SetColumnValues(asTableNames, asColumnnames, sAttribute, sValue)

			Else
				Exit Sub
			End If

		End If
		
		' Reached by both the single and the list path, so every applied change is saved.
		objMetaBuilder.SaveMetadata

	End Sub


	Private Sub subJoinRelationSetValue()

		Dim sMetadataID As String = http.Request("MetadataID")
		Dim sJoinRelationID As String = http.Request("JoinRelationID")
		Dim sAttribute As String = http.Request("Attribute")
		Dim sValue As String = http.Request("Value").Trim

		If String.IsNullOrEmpty(sMetadataID) Then
			Throw new Exception("Missing parameter MetadataID.")
		End If

		If String.IsNullOrEmpty(sAttribute) Then
			Throw new Exception("Missing parameter Attribute.")
		End If

		Dim objMetaBuilder As new rdMetaBuilder(sMetadataID)

		' A single JoinRelationID takes precedence over the "¿"-separated JoinRelationIDs list.
		' With neither, the request ends unsaved.
		If Not String.IsNullOrEmpty(sJoinRelationID) Then

			' Got a single JoinRelationID - find it
			
			Dim objJoinRelation As rdMetadataJoinRelation = objMetaBuilder.FindJoinRelation(sJoinRelationID)
			If IsNothing(objJoinRelation) Then
				Throw new Exception("Cound not find JoinRelation.")
			End If

			objJoinRelation.SetString(sAttribute, sValue)
	
		Else
		
			' No sJoinRelationID in querystring.
			' We want to set the same value for a list of JoinRelations, if any selected.

			Dim sJoinRelationIDs As String = http.Request("JoinRelationIDs")

			If String.IsNullOrEmpty(sJoinRelationIDs) Then
				Exit Sub
			End If

			Dim asJoinRelationIDs As String() = sJoinRelationIDs.Split("¿")
			objMetaBuilder.SetJoinRelationValues(asJoinRelationIDs, sAttribute, sValue)

		End If

		objMetaBuilder.SaveMetadata

	End Sub


	Private Sub subJoinRelationDetailsSetValue()

		Dim sMetadataID As String = http.Request("MetadataID")
		Dim sJoinRelationID As String = http.Request("JoinRelationID")
		Dim sRowNr As String = http.Request("RowNr")
		Dim sAttribute As String = http.Request("Attribute")
		' Unlike the other setters, Value is stored without trimming.
		Dim sValue As String = http.Request("Value")

		If String.IsNullOrEmpty(sMetadataID) Then
			Throw new Exception("Missing parameter MetadataID.")
		End If

		If String.IsNullOrEmpty(sJoinRelationID) Then
			Throw new Exception("Missing parameter JoinRelationID.")
		End If

		If String.IsNullOrEmpty(sRowNr) Then
			Throw new Exception("Missing parameter RowNr.")
		End If

		If String.IsNullOrEmpty(sAttribute) Then
			Throw new Exception("Missing parameter Attribute.")
		End If

		Dim objMetaBuilder As new rdMetaBuilder(sMetadataID)
		' RowNr is a 1-based position among the join's JoinRelationDetails. number('2') picks the
		' second one, while a non-numeric RowNr gives NaN, matches nothing and raises the
		' not-found error.
		Dim eleJoinRelationDetails As XmlElement = _
			objMetaBuilder._xmlMetadata.SelectSingleNode( _
				"Metadata/JoinRelation[@JoinRelationID=" & sXPathLiteral(sJoinRelationID) & "]/JoinRelationDetails[number(" & sXPathLiteral(sRowNr) & ")]")

		If IsNothing(eleJoinRelationDetails) Then
			Throw new Exception("Cound not find JoinRelationDetails.")
		End If

		eleJoinRelationDetails.SetAttribute(sAttribute, sValue)
		objMetaBuilder.SaveMetadata

	End Sub

	Private Sub subAddJoin()

		Dim sMetadataID As String = http.Request("MetadataID")
		Dim sTableName As String = http.Request("TableName")

		If String.IsNullOrEmpty(sMetadataID) Then
			Throw new Exception("Missing parameter MetadataID.")
		End If

		Dim objMetaBuilder As new rdMetaBuilder(sMetadataID)
		Dim objJoinRelation As rdMetadataJoinRelation = objMetaBuilder.CreateNewJoin(sTableName)

		' A Nothing result means the join could not be created, and the builder's LastError is
		' shown instead of an ID.
		If objJoinRelation Is Nothing Then
			rdScript.AjaxPopupResponse("pupAjaxResponse", "Error", objMetaBuilder.LastError)
			Exit Sub
		End If

		' The client reads the new join's ID from this plain-text reply.
		HttpContext.Current.Response.Write("JoinRelationID=" & objJoinRelation.JoinRelationID)

	End Sub
	
	Private Sub subSetJoinFriendlyName(eleJoin As XmlElement)

		Dim eleTable1, eleTable2 As XmlElement
		Dim sTable1 As String = ""
		Dim sJoinFriendlyName As String
		Dim sTable2 As String = ""

		eleTable1 = _
			eleJoin.SelectSingleNode("/Metadata/Table[not(@TableName=" & sXPathLiteral(eleJoin.GetAttribute("FromTableName")) & ")]")
		If Not IsNothing(eleTable1) Then
			sTable1 = eleTable1.GetAttribute("FriendlyName")
		End If
		eleTable2 = _
			eleJoin.SelectSingleNode("/Metadata/Table[not(@TableName=" & sXPathLiteral(eleJoin.GetAttribute("ToTableName")) & ")]")
		If Not IsNothing(eleTable2) Then
			sTable2 = eleTable2.GetAttribute("FriendlyName")
		End If

		If eleJoin.GetAttribute("Relation") = "Inner Join" Then
			sJoinFriendlyName = sTable1 & " - " & sTable2
		Else
			sJoinFriendlyName = sTable1 & " -> " & sTable2
		End If

		' Nothing is done with the new FriendlyName.
	
	End Sub

	Private Sub subRemoveJoin()

		Dim sMetadataID As String = http.Request("MetadataID")
		Dim sJoinRelationID As String = http.Request("JoinRelationID")

		If String.IsNullOrEmpty(sMetadataID) Then
			Throw new Exception("Missing parameter MetadataID.")
		End If

		If String.IsNullOrEmpty(sJoinRelationID) Then
			Throw new Exception("Missing parameter JoinRelationID.")
		End If

		Dim objMetaBuilder As new rdMetaBuilder(sMetadataID)
		Dim eleJoin As XmlElement = _
			objMetaBuilder._xmlMetadata.SelectSingleNode("Metadata/JoinRelation[@JoinRelationID=" & sXPathLiteral(sJoinRelationID) & "]")
		' An unknown JoinRelationID is ignored without saving or replying.
		If Not IsNothing(eleJoin) Then
			eleJoin.ParentNode.RemoveChild(eleJoin)
			objMetaBuilder.SaveMetadata
		End If

	End Sub

	Private Sub subAddJoinDetails()

		Dim sMetadataID As String = http.Request("MetadataID")
		Dim sJoinRelationID As String = http.Request("JoinRelationID")

		If String.IsNullOrEmpty(sMetadataID) Then
			Throw new Exception("Missing parameter MetadataID.")
		End If

		If String.IsNullOrEmpty(sJoinRelationID) Then
			Throw new Exception("Missing parameter JoinRelationID.")
		End If

		Dim objMetaBuilder As new rdMetaBuilder(sMetadataID)
		Dim objJoinRelation As rdMetadataJoinRelation = objMetaBuilder.FindJoinRelation(sJoinRelationID)

		If IsNothing(objJoinRelation) Then
			Throw new Exception("Cound not find JoinRelation.")
		End If

		' The new details row is added through the join object, and then the whole metadata file
		' is saved.
		objJoinRelation.AddFreshJoinRelationDetails(false)
		
		objMetaBuilder.SaveMetadata

	End Sub

	Private Sub subRemoveJoinDetails()

		Dim sMetadataID As String = http.Request("MetadataID")
		Dim sJoinRelationID As String = http.Request("JoinRelationID")
		Dim sRowNr As String = http.Request("RowNr")

		If String.IsNullOrEmpty(sMetadataID) Then
			Throw new Exception("Missing parameter MetadataID.")
		End If

		If String.IsNullOrEmpty(sJoinRelationID) Then
			Throw new Exception("Missing parameter JoinRelationID.")
		End If

		If String.IsNullOrEmpty(sRowNr) Then
			Throw new Exception("Missing parameter RowNr.")
		End If

		' Get the XmlElement that contains the JoinRelationDetails to remove.
		Dim objMetaBuilder As new rdMetaBuilder(sMetadataID)
		' Uses the same 1-based position lookup as JoinRelationDetailsSetValue, so RowNr must name
		' an existing row.
		Dim eleJoinRelationDetails As XmlElement = _
			objMetaBuilder._xmlMetadata.SelectSingleNode( _
				"Metadata/JoinRelation[@JoinRelationID=" & sXPathLiteral(sJoinRelationID) & "]/JoinRelationDetails[number(" & sXPathLiteral(sRowNr) & ")]")

		If IsNothing(eleJoinRelationDetails) Then
			Throw new Exception("Cound not find JoinRelationDetails.")
		End If

		' Removing a row shifts the positions of later rows down by one, so a RowNr the client
		' holds is only valid against the current list.
		eleJoinRelationDetails.ParentNode.RemoveChild(eleJoinRelationDetails)
		objMetaBuilder.SaveMetadata

  	End Sub

	''' <summary>
	''' Falls back to the request's own physical path when the application path is empty. Trailing
	''' "/" and then "\" are stripped, so "C:\site\" becomes "C:\site" and callers can append
	''' "/_Definitions" or "/_Metadata" without doubling the separator.
	''' </summary>
	Private Function sGetPhysicalPath() As String

		Dim sPath As String = HttpContext.Current.Request.PhysicalApplicationPath
		If String.IsNullOrEmpty(sPath) Then
			sPath = HttpContext.Current.Request.PhysicalPath
		End If

		sPath = sPath.TrimEnd("/")
		sPath = sPath.TrimEnd("\")

		Return sPath

	End Function

	Private Function sGetMetadataFilename(ByVal sMetadataID As String) As String

		' GetFullPath resolves both paths, and the folder keeps its trailing separator. An ID such
		' as "..\x" resolves outside the folder and fails the case-insensitive prefix test, and a
		' sibling folder such as "_MetadataOld" fails it as well.
		Dim sFolder As String = System.IO.Path.GetFullPath(sGetPhysicalPath() & "/_Metadata/")
		Dim sFilename As String = System.IO.Path.GetFullPath(sFolder & sMetadataID & ".lgx")
		If Not sFilename.StartsWith(sFolder, StringComparison.OrdinalIgnoreCase) Then
			Throw new Exception("Invalid MetadataID.")
		End If

		Return sFilename

	End Function

	''' <summary>
	''' Builds an XPath string literal for any value. With no apostrophe it uses single quotes, and
	''' with no double quote it uses double quotes. With both, it splits around each apostrophe, so
	''' a'b"c becomes concat('a',"'",'b"c'). Nothing is treated as an empty string.
	''' </summary>
	Private Function sXPathLiteral(ByVal sValue As String) As String

		If sValue Is Nothing Then sValue = ""
		If Not sValue.Contains("'") Then Return "'" & sValue & "'"
		If Not sValue.Contains("""") Then Return """" & sValue & """"
		Return "concat('" & sValue.Replace("'", "',""'"",'") & "')"

	End Function


	Private Sub subCompactMetadata()

		Dim sMetadataID As String = http.Request("MetadataID")

		If String.IsNullOrEmpty(sMetadataID) Then
			Throw new Exception("Missing parameter MetadataID.")
		End If

		Dim objMetaBuilder As new rdMetaBuilder(sMetadataID)
		' Loading and compaction are left entirely to rdMetaBuilder. No save or reply is made
		' here.
		objMetaBuilder.CompactMetadata

	End Sub


End Class
