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
    Public Iterator Function IterateSubfolders(ByVal IncludeSubTree As Boolean, ByVal RowRequestCount As Integer, propsToGet As IEnumerable(Of Tags)) As IEnumerable(Of FolderRow)
        UpdateLastUseOfInterface()
        Dim tab As IMAPITable = Nothing
        Try
            ' Flags start at zero, so a store without Unicode support gets neither flag unless a
            ' subtree is requested.
            Dim flags As GetHierarchyTableFlags = Nothing
            If StoreSupportsUnicode Then
                flags = GetHierarchyTableFlags.Unicode
            End If
            If IncludeSubTree Then
                flags = flags Or GetHierarchyTableFlags.Depth
            End If

            If Me.Store.StoreType = StoreType.PublicFolder OrElse Me.Store.IsCachedMode Then
                If IncludeSubTree Then
                    ' The Depth flag built above is not used on this path; the walk does its own
                    ' recursion level by level.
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
                        propsToGet = {CType(&HFFF0102UI, Tags), CType(&H3001001FUI, Tags), CType(&H30050003UI, Tags)}
                    End If
                    ' Missing tags are appended after the caller's tags, so the caller's columns
                    ' keep their order.
                    If Not propsToGet.Contains(CType(&HFFF0102UI, Tags)) Then propsToGet = propsToGet.Concat({CType(&HFFF0102UI, Tags)})
                    If Not propsToGet.Contains(CType(&H3001001FUI, Tags)) Then propsToGet = propsToGet.Concat({CType(&H3001001FUI, Tags)})
                    If Not propsToGet.Contains(CType(&H30050003UI, Tags)) Then propsToGet = propsToGet.Concat({CType(&H30050003UI, Tags)})
                    If Not propsToGet.Contains(CType(&H66B5001FUI, Tags)) Then propsToGet = propsToGet.Concat({CType(&H66B5001FUI, Tags)})
                    If Not propsToGet.Contains(CType(&HE090102UI, Tags)) Then propsToGet = propsToGet.Concat({CType(&HE090102UI, Tags)})
                    If st.Success Then
                        Dim sc = tab.SetColumns(propsToGet.ToArray, CType(0, SetColumnsFlags))
                        If Not sc.Success Then Throw sc.GetException(AddressOf tab.GETLASTERROR, "")
                    End If

                    ' A failed status yields no rows at all.
                    If st.Success Then

                        For Each row In tab.AsMapiFolderTable(RowRequestCount)
                            ' Every row from this single-level table gets these two values forced,
                            ' overriding whatever the store returned for them.
                            row.Int32Prop(CType(&H30050003, TagTypes.Ints)) = 1
                            row.BooleanProp(CType(&H6705000B, TagTypes.Booleans)) = True
                            Yield row
                        Next
                    End If
                End If
            Else
                ' Here IncludeSubTree acts only through the Depth flag, so the store's hierarchy
                ' table itself returns the whole subtree.
                Dim st = Me.IMapiFolder.GetHierarchyTable(flags, tab)
                If IsNothing(propsToGet) Then
                    ' these are the props we always want to have
                    ' need to check whether propsToGet already holds a tag before adding it
                    ' otherwise we will get an LNOT_CMP error due to duplicate int tags
                    propsToGet = {CType(&H66700102UI, Tags), CType(&H3001001FUI, Tags), CType(&H30050003UI, Tags)}
                End If
                ' This list differs from the other branch in its first tag, and it adds no fifth
                ' tag.
                If Not propsToGet.Contains(CType(&H66700102UI, Tags)) Then propsToGet = propsToGet.Concat({CType(&H66700102UI, Tags)})
                If Not propsToGet.Contains(CType(&H3001001FUI, Tags)) Then propsToGet = propsToGet.Concat({CType(&H3001001FUI, Tags)})
                If Not propsToGet.Contains(CType(&H30050003UI, Tags)) Then propsToGet = propsToGet.Concat({CType(&H30050003UI, Tags)})
                If Not propsToGet.Contains(CType(&H66B5001FUI, Tags)) Then propsToGet = propsToGet.Concat({CType(&H66B5001FUI, Tags)})
                If st.Success Then
                    Dim sc = tab.SetColumns(propsToGet.ToArray, CType(0, SetColumnsFlags))
                    If Not sc.Success Then Throw sc.GetException(AddressOf tab.GETLASTERROR, "")
                End If
                If st.Success Then

                    For Each row In tab.AsMapiFolderTable(RowRequestCount)
                        Yield row
                    Next
                End If
            End If
        Finally
            ' Because this is an iterator, the Finally runs only when the caller finishes
            ' enumerating or disposes the enumerator, so the table stays open while rows are being
            ' yielded.
            If tab IsNot Nothing Then DirectCast(tab, IDisposable).Dispose()
        End Try
    End Function
#End Region

End Class
