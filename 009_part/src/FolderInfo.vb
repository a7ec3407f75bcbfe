Imports Mapi.NET

''' <summary>
''' One folder of a side's tree as the folder analyzer sees it. Path and WKPath are relative to the
''' starting folder; RootPath and RootWKPath are the starting folder's own full paths.
''' </summary>
Public Class FolderInfo
    Public Property FolderID As PR_SOURCE_KEY
    Public Property ParentID As PR_SOURCE_KEY
    Public Property LinkedID As PR_SOURCE_KEY
    Public Property Modified As Date
    Public Property Path As String
    Public Property WKPath As TokenizedFolderPath
    Public Property RootPath As String
    Public Property RootWKPath As TokenizedFolderPath
    Public Property ParentPath As String
    Public Property ParentWKPath As String
    Public Property WellKnown As Store.WellKnownFolderTypes
    Public Property Disposition As FolderTrackingItem.FolderDisposition
End Class
