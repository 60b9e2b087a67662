Option Compare Text
Option Strict Off
Option Explicit On 

	
Friend Module DocWrapper
	
	' *************************************************************************
	'
	' clsDocWrapperLit - using a lite like approach
	'
	' *************************************************************************
	Friend Class clsDocWrapperLite
		''' <summary>
		''' Holds the only stored location; DOSPath and FolderURL are both worked out from it on
		''' every read.
		''' </summary>
		Private mstrURL As String
		
		
		
		
		
		' === Support Functions ========================================================
		Private Function EnsureDOSPath(ByRef DOSPath As String) As String
			Dim strResult As String
			
			strResult = DOSPath
			strResult = Trim(strResult)
			strResult = Replace(strResult, "file:///", "")
			strResult = Replace(strResult, "/", "\")
			EnsureDOSPath = strResult
		End Function
		
		
		Private Function EnsureURL(ByRef strURL As String) As String
			Dim strResult As String
			' Only trims and turns "\" into "/"; no scheme is added here.
			strResult = strURL
			strResult = Trim(strResult)
			strResult = Replace(strResult, "\", "/")
			
			EnsureURL = strResult
		End Function
		
		
		
		
		' === Called from Property : DOSPathRel(RelativeToDoc) ========================
		Private Function CRel2AbsURL(ByVal PageURL As String, ByVal RelToFolderURL As String) As String    'strRelToFolderURL needs no trail '\'
			Dim i As Short
			Dim iNumUpLevel As Short
			
			
			' if empty then you must be relative to the base url
			If PageURL = "" Then
				' An empty page gives the folder back unchanged.
				CRel2AbsURL = RelToFolderURL
				Exit Function
			End If
			
			' as above for unsaved
			' empty then your referrng to an unsaved file
			If LCase(Left(RelToFolderURL, 8)) = "unsaved:" Then
				CRel2AbsURL = PageURL
				Exit Function
			End If
			
			
			' is the PageUR alreadty absolute - if so just leave it be
			If InStr(1, PageURL, "::") > 0 Then
				CRel2AbsURL = PageURL
				Exit Function
			End If
			
			' get the amount of up levels - - 1 less b/c of start with \
			iNumUpLevel = 0
			' Each leading "../" counts one level, so "../../x.htm" against "a/b/c" ends as
			' "a/x.htm".
			Do While Left(PageURL, 3) = "../"
				iNumUpLevel = iNumUpLevel + 1
				PageURL = Right(PageURL, Len(PageURL) - 3)
			Loop 
			
			' remove the last folder level for the up level
			' sfolderurl can have no trailing slash
			For i = 1 To iNumUpLevel
				' Needs at least one "/" left for each up level, or the length given to Left is
				' -1.
				RelToFolderURL = Left(RelToFolderURL, InStrRev(RelToFolderURL, "/") - 1)
			Next 
			
			' the new folderurl
			CRel2AbsURL = RelToFolderURL & "/" & PageURL
			
			CRel2AbsURL = Replace(CRel2AbsURL, "\", "/")
			' Only one trailing slash is dropped.
			If Right(CRel2AbsURL, 1) = "/" Then CRel2AbsURL = Left(CRel2AbsURL, Len(CRel2AbsURL) - 1)
			
		End Function
		
		
		' -- Properties -------------------------------------------------------------
		Friend Property DOSPath() As String
			Get
				' all file ops (watch out for URL to DOC converions)
				' created now from the URL variable - ensure they can still be set but
				' have a problem if family URLs are used!!!
				If mstrURL = "" Then
					DOSPath = ""
				Else
					DOSPath = EnsureDOSPath(mstrURL)
				End If
			End Get
			Set(ByVal Value As String)
				If Value = "" Then
					mstrURL = ""
				Else
					mstrURL = "file:///" & EnsureURL(Value)
				End If
			End Set
		End Property
		
		Default Friend WriteOnly Property DOSPathRel(ByVal RelativeToDoc As clsDocWrapperLite) As String
			Set(ByVal nDOSPath As String)
				' can handle abs or paths relative to
				' currently relative to the current ACTIVE document - limitations!!!!
				If Mid(nDOSPath, 2, 1) = ":" Then
					' absolute
					mstrURL = EnsureURL("file:///" & nDOSPath)
				ElseIf InStr(1, nDOSPath, "::") > 0 Then
					' can handle right-click menus with absolute URLs
					' Also PERL scripts also have absolute URLs in the format <file>::<X> so don't mess with these
					' don't have "file:///" in front - need to review the rest of the code out for consistency
					mstrURL = Trim(nDOSPath)
				Else
					mstrURL = EnsureURL(nDOSPath)
					' RelativeToDoc must be set here, since its FolderURL is read.
					mstrURL = CRel2AbsURL(mstrURL, RelativeToDoc.FolderURL)
				End If
			End Set
		End Property
		
		
		' returns the Folder URL for the document - assumes that the file name plus any
		' nested folders in the path are '/' delimited in the Filter string array
		Friend ReadOnly Property FolderURL() As String
			Get
				' returns the folder name for this file - may be the base url in which case is 'group:groupname'
				If InStrRev(mstrURL, ".") > InStrRev(mstrURL, "/") Then
					' - you have a file name part - must assume you want
					' to get the containing folders part
					FolderURL = Left(mstrURL, InStrRev(mstrURL, "/") - 1)
				Else
					FolderURL = mstrURL
				End If
			End Get
		End Property
	End Class
End Module
