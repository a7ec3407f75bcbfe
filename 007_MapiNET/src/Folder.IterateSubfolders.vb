' Enumerates a folder's child folders as FolderRow items, either one level deep or the whole
' subtree. For public-folder and cached-mode stores, a subtree request goes to WalkTreeProcessor.
' Otherwise the folder's hierarchy table is opened, its columns are set to the caller's tags plus
' a required set, and rows are read in batches of RowRequestCount. Both table paths share one
' table variable, which the Finally block releases. In an iterator, that block runs only when
' enumeration ends or the enumerator is disposed.
Imports System.Runtime.InteropServices
Imports System.Web
Imports Mapi.NET.COM
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.Wrappers
Imports Mapi.NET.Wrappers.Restrictions

Partial Public Class Folder
    Inherits MapiProps

#Region "Interface"
    ''' <summary>
    ''' As an iterator, none of this body runs until the caller starts enumerating. Passing Nothing
    ''' for propsToGet selects a default column set.
    ''' </summary>
    Public Iterator Function IterateSubfolders(ByVal IncludeSubTree As Boolean, ByVal RowRequestCount As Integer, propsToGet As IEnumerable(Of Tags)) As IEnumerable(Of FolderRow)
        UpdateLastUseOfInterface()
        Dim tab As IMAPITable = Nothing
        Try
            ' Flags start empty. Unicode is added when the store supports it, and Depth only for a
            ' subtree request, so the table lists all descendants rather than direct children.
            Dim flags As GetHierarchyTableFlags = Nothing
            If StoreSupportsUnicode Then
                flags = GetHierarchyTableFlags.Unicode
            End If
            If IncludeSubTree Then
                flags = flags Or GetHierarchyTableFlags.Depth
            End If

            ' Only in this branch are rows stamped after reading and PR_PARENT_ENTRYID requested.
            If Me.Store.StoreType = StoreType.PublicFolder OrElse Me.Store.IsCachedMode Then
                If IncludeSubTree Then
                    For Each row In WalkTreeProcessor(Me, propsToGet?.Where(Function(__) __).ToArray, 1, True)
                        ' for cached-mode outlook or public folders, we have to walk the tree manually rather than use MAPI_DEPTH
                        Yield row
                    Next
                Else
                    Dim st = Me.IMapiFolder.GetHierarchyTable(flags, tab)
                    If IsNothing(propsToGet) Then
                        ' these are the props we always want to have
                        ' need to check whether propsToGet already holds a tag before adding it
                        ' otherwise we will get an LNOT_CMP error due to duplicate int tags
                        propsToGet = {Tags.PR_ENTRYID, Tags.PR_DISPLAY_NAME, Tags.PR_DEPTH}
                    End If
                    ' Missing required tags are appended in this order after the caller's. For
                    ' example, {PR_DISPLAY_NAME} becomes {PR_DISPLAY_NAME, PR_ENTRYID, PR_DEPTH,
                    ' PR_FOLDER_PATHNAME, PR_PARENT_ENTRYID}.
                    If Not propsToGet.Contains(Tags.PR_ENTRYID) Then propsToGet = propsToGet.Concat({Tags.PR_ENTRYID})
                    If Not propsToGet.Contains(Tags.PR_DISPLAY_NAME) Then propsToGet = propsToGet.Concat({Tags.PR_DISPLAY_NAME})
                    If Not propsToGet.Contains(Tags.PR_DEPTH) Then propsToGet = propsToGet.Concat({Tags.PR_DEPTH})
                    If Not propsToGet.Contains(Tags.PR_FOLDER_PATHNAME) Then propsToGet = propsToGet.Concat({Tags.PR_FOLDER_PATHNAME})
                    If Not propsToGet.Contains(Tags.PR_PARENT_ENTRYID) Then propsToGet = propsToGet.Concat({Tags.PR_PARENT_ENTRYID})
                    ' If GetHierarchyTable failed, both checks are skipped and the iterator yields
                    ' nothing without raising. A SetColumns failure instead throws, using the
                    ' table's last error.
                    If st.Success Then
                        Dim sc = tab.SetColumns(propsToGet.ToArray, SetColumnsFlags.None)
                        If Not sc.Success Then Throw sc.GetException(AddressOf tab.GETLASTERROR, "")
                    End If

                    If st.Success Then

                        For Each row In tab.AsMapiFolderTable(RowRequestCount)
                            ' This table is opened without Depth, so every row is a direct child.
                            ' Each row therefore gets depth 1 and is marked as an IPM-subtree
                            ' descendant.
                            row.Int32Prop(TagTypes.Ints.PR_DEPTH) = 1
                            row.BooleanProp(TagTypes.Booleans.PR_PST_IPMSUBTREE_DESCENDANT) = True
                            Yield row
                        Next
                    End If
                End If
            Else
                ' This branch requests the long-term entry ID instead of PR_ENTRYID and does not
                ' add PR_PARENT_ENTRYID. Rows are yielded as the table returns them, with depth
                ' taken from the table.
                Dim st = Me.IMapiFolder.GetHierarchyTable(flags, tab)
                If IsNothing(propsToGet) Then
                    ' these are the props we always want to have
                    ' need to check whether propsToGet already holds a tag before adding it
                    ' otherwise we will get an LNOT_CMP error due to duplicate int tags
                    propsToGet = {Tags.PR_LONGTERM_ENTRYID_FROM_TABLE, Tags.PR_DISPLAY_NAME, Tags.PR_DEPTH}
                End If
                If Not propsToGet.Contains(Tags.PR_LONGTERM_ENTRYID_FROM_TABLE) Then propsToGet = propsToGet.Concat({Tags.PR_LONGTERM_ENTRYID_FROM_TABLE})
                If Not propsToGet.Contains(Tags.PR_DISPLAY_NAME) Then propsToGet = propsToGet.Concat({Tags.PR_DISPLAY_NAME})
                If Not propsToGet.Contains(Tags.PR_DEPTH) Then propsToGet = propsToGet.Concat({Tags.PR_DEPTH})
                If Not propsToGet.Contains(Tags.PR_FOLDER_PATHNAME) Then propsToGet = propsToGet.Concat({Tags.PR_FOLDER_PATHNAME})
                If st.Success Then
                    Dim sc = tab.SetColumns(propsToGet.ToArray, SetColumnsFlags.None)
                    If Not sc.Success Then Throw sc.GetException(AddressOf tab.GETLASTERROR, "")
                End If
                If st.Success Then

                    For Each row In tab.AsMapiFolderTable(RowRequestCount)
                        Yield row
                    Next
                End If
            End If
        Finally
            ' The table is disposed through IDisposable whether enumeration completes, the caller
            ' stops early, or an exception is thrown.
            If tab IsNot Nothing Then DirectCast(tab, IDisposable).Dispose()
        End Try
    End Function
#End Region

End Class
