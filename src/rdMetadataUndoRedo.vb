' Keeps a per-session undo/redo history for an edited metadata definition file and the shared
' settings file by copying each version to a GUID-named XML snapshot in the data cache. The
' session holds a comma-separated list of snapshot GUIDs and a pointer to the current one.
' SaveForUndoRedo appends to or truncates that list before a save, and Undo and Redo copy
' snapshots back over the live file and move the pointer. Each path that updates the session ends
' in subSetUndoRedoCookies, so the browser learns which actions are available. Which live file a
' snapshot is restored to is decided by reading the snapshot's opening text.
Imports System.IO
Imports System.Xml
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports MetadataProviders

Public Class rdMetadataUndoRedo

    Private st As rdState = New rdState()
    Private _sSettingsFilename As String = rdState.sGetPhysicalPath() + "/_Definitions/_Settings.lgx"
    ''' <summary>
    ''' Built from the metadata ID in the constructor; it is the target for every restored snapshot
    ''' that is not a settings file.
    ''' </summary>
    Private _sMetadataFilename As String
    Private _sMetadataID As String

    Sub New(ByVal sMetadataID As String)
        _sMetadataID = sMetadataID
        _sMetadataFilename = rdState.sGetPhysicalPath() + "/_Metadata/" + _sMetadataID + ".lgx"
    End Sub

    ''' <summary>
    ''' Clears the history only when the session's undo/redo key differs from the one last recorded,
    ''' so repeated calls with the same key keep the existing stack.
    ''' </summary>
    Shared Sub subInitUndoRedo()
        Dim sUndoRedo As String = HttpContext.Current.Session("rdMdUndoRedoKey")
        If sUndoRedo = HttpContext.Current.Session("rdMdSavedUndoRedoKey") Then Exit Sub
        HttpContext.Current.Session("rdMdSavedUndoRedoKey") = sUndoRedo
        HttpContext.Current.Session("rdMdUndoStack") = ""
        HttpContext.Current.Session("rdMdCurrUndo") = ""
        subSetUndoRedoCookies()
    End Sub
    Friend Sub SaveForUndoRedo(ByVal sSaveFilename As String, Optional ByVal bDontTruncate As Boolean = False)
        Dim sUndoStack As String, sCurrUndo, sNewUndo As String, sParts() As String
        Dim iPos As Integer, bWasTruncated As Boolean

        sUndoStack = HttpContext.Current.Session("rdMdUndoStack")
        sCurrUndo = HttpContext.Current.Session("rdMdCurrUndo")
        bWasTruncated = False

        ' If we are performing an Undo/Redo, then truncate everything after the current undo. After
        ' undoing the oldest entry, current is cleared and only that entry is kept.
        If Not bDontTruncate AndAlso sUndoStack <> "" Then
            sParts = sUndoStack.Split(",")
            iPos = Array.IndexOf(sParts, sCurrUndo)
            ' With stack A,B,C,D and current B, the array is cut to A,B,C and current becomes C. C
            ' already holds the displayed state (see Undo), so no new snapshot is copied.
            If iPos < sParts.Length - 1 Then  ' current undo is NOT last item in list
                ReDim Preserve sParts(iPos + 1) ' trim anything after the current UNDO
                sUndoStack = String.Join(",", sParts)
                sCurrUndo = sParts(sParts.Length - 1)
                bWasTruncated = True
            End If
        End If

        If Not bWasTruncated Then
            sCurrUndo = Guid.NewGuid().ToString()
            If sUndoStack <> "" Then sUndoStack += ","
            sUndoStack += sCurrUndo
            sNewUndo = st.DataCacheLocation() + "/MetadataUndoRedo_" + sCurrUndo + ".xml"
            ' If the file being saved does not exist, the session is left unchanged and the new
            ' GUID is dropped.
            If Not System.IO.File.Exists(sSaveFilename) Then Exit Sub
            System.IO.File.Copy(sSaveFilename, sNewUndo)
        End If

        HttpContext.Current.Session("rdMdUndoStack") = sUndoStack
        HttpContext.Current.Session("rdMdCurrUndo") = sCurrUndo
        subSetUndoRedoCookies()
    End Sub
    Friend Sub Undo()
        Dim sCurrUndo As String = HttpContext.Current.Session("rdMdCurrUndo")
        Dim sUndoStack As String = HttpContext.Current.Session("rdMdUndoStack")
        Dim sParts() As String = sUndoStack.Split(",")
        Dim iPos As Integer = Array.IndexOf(sParts, sCurrUndo)
        If iPos < 0 Then Exit Sub
        Dim sUndo As String = st.DataCacheLocation + "/MetadataUndoRedo_" + sCurrUndo + ".xml"
        Dim bIsSettings As Boolean = isSettingsFile(sUndo)
        ' When the pointer is on the newest entry, the displayed state has no snapshot yet, so one
        ' is appended without truncating to give Redo a target. iPos and sParts still reflect the
        ' list read before that append.
        If sParts.Length = iPos + 1 Then
            If bIsSettings Then
                SaveForUndoRedo(_sSettingsFilename, True)
            Else
                SaveForUndoRedo(_sMetadataFilename, True)
            End If
        End If
        If bIsSettings Then
            System.IO.File.Copy(sUndo, _sSettingsFilename, True)
        Else
            ' The live metadata file is deleted before the overwriting copy; the settings branch
            ' copies over its file directly.
            System.IO.File.Delete(_sMetadataFilename)
            System.IO.File.Copy(sUndo, _sMetadataFilename, True)
        End If
        ' Stepping back keeps the rule that the displayed state is the entry after the pointer.
        ' Undoing the oldest entry clears the pointer, which IndexOf then reads as -1.
        iPos -= 1
        If iPos < 0 Then
            HttpContext.Current.Session("rdMdCurrUndo") = Nothing
        Else
            HttpContext.Current.Session("rdMdCurrUndo") = sParts(iPos)
        End If
        subSetUndoRedoCookies()
    End Sub
    Friend Sub Redo()
        Dim sCurrUndo As String = HttpContext.Current.Session("rdMdCurrUndo")
        Dim sUndoStack As String = HttpContext.Current.Session("rdMdUndoStack")
        Dim sParts() As String = sUndoStack.Split(",")
        ' The entry to restore sits two past the pointer, because the one right after it is what
        ' is displayed now. For example, stack A,B,C,D with pointer B restores D and moves the
        ' pointer to C.
        Dim iPos As Integer = Array.IndexOf(sParts, sCurrUndo) + 2
        If iPos >= sParts.Length Then Exit Sub
        Dim sRedo As String = st.DataCacheLocation + "/MetadataUndoRedo_" + sParts(iPos) + ".xml"
        If isSettingsFile(sRedo) Then
            System.IO.File.Copy(sRedo, _sSettingsFilename, True)
        Else
            System.IO.File.Delete(_sMetadataFilename)
            System.IO.File.Copy(sRedo, _sMetadataFilename, True)
        End If
        HttpContext.Current.Session("rdMdCurrUndo") = sParts(iPos - 1)
        subSetUndoRedoCookies()
    End Sub
    Friend Shared Sub subSetUndoRedoCookies() ' And whether it is valid to do undo/redo right now.
        Dim sCurrUndo As String = HttpContext.Current.Session("rdMdCurrUndo")
        Dim sUndoStack As String = HttpContext.Current.Session("rdMdUndoStack")
        Dim sParts() As String = sUndoStack.Split(",")
        Dim iPos As Integer = Array.IndexOf(sParts, sCurrUndo)

        ' An empty stack splits into a single blank item, so this check covers the empty case.
        If sParts(0) = "" Then   'first item in undo stack is always blank or a displayname
            iPos = -1   ' nothing to undo in this case. undo stack starts with currently displayed item that is not yet saved.
        End If
        Dim bUndoOK As Boolean = False, bRedoOK As Boolean = False

        If iPos > -1 Then bUndoOK = True
        ' Redo needs an entry two places past the pointer, matching the index Redo uses.
        If iPos < sParts.Length - 2 Then bRedoOK = True
        HttpContext.Current.Response.Cookies.Remove("rdMdAllowUndo")
        HttpContext.Current.Response.Cookies.Remove("rdMdAllowRedo")
        Dim cookieUndo As New HttpCookie("rdMdAllowUndo", bUndoOK)
        ' Left readable by client script so the page can enable or disable its undo/redo controls.
        cookieUndo.HttpOnly = False
        HttpContext.Current.Response.SetCookie(cookieUndo)
        Dim cookieRedo As New HttpCookie("rdMdAllowRedo", bRedoOK)
        cookieRedo.HttpOnly = False
        HttpContext.Current.Response.SetCookie(cookieRedo)
    End Sub
    Private Function isSettingsFile(ByVal sFilename As String) As Boolean
        Const iNumChars As Integer = 200
        Dim sReader As StreamReader = New StreamReader(sFilename)
        ' Bounds 0 To 200 give 201 characters; only this head of the file is searched, and any
        ' slots not filled by the read stay as null characters.
        Dim ach(0 To iNumChars) As Char
        sReader.ReadBlock(ach, 0, ach.Length)
        Dim sFileTop As String = New String(ach)
        sReader.Close()
        Return sFileTop.Contains("<Setting")
    End Function
End Class
