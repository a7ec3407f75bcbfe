' Runs property-based searches over a folder's messages and walks its subfolder tree, as part of
' the Folder class. Every public Search and SearchAssociated overload ends up in SearchContents;
' they differ only in the associated flag and in whether date bounds are given. SearchContents
' parses the query, maps each named property to a tag and builds the set of columns to fetch. It
' then yields matches from this folder before those from its subfolders. WalkTreeProcessor is a
' separate depth-first walk that yields each subfolder's row followed by that subfolder's
' descendants. All of these are lazy iterators, so no work happens until the caller enumerates.
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports Mapi.NET.IDsAndFlags
Imports Mapi.NET.Structs
Imports Mapi.NET.Tags
Imports Mapi.NET.Utils
Imports Mapi.NET.Wrappers
Imports TraceLogging
Imports StructuredQueryParser
Imports Mapi.NET.QueryParser

Partial Public Class Folder
    Inherits MapiProps

    ''' <summary>
    ''' Yields rows in pre-order. For a folder holding B (which holds C) and D, the order is B, C,
    ''' D. A folder whose PR_SUBFOLDERS is false yields nothing, which ends the recursion at leaves.
    ''' </summary>
    Private Iterator Function WalkTreeProcessor(
             fromHere As Folder,
             propsToGet() As Tags,
             depth As Integer,
             isPst As Boolean) As IEnumerable(Of FolderRow)

        UpdateLastUseOfInterface()

        If fromHere.BooleanProp(TagTypes.Booleans.PR_SUBFOLDERS) Then

            For Each row In fromHere.IterateSubfolders(False, propsToGet)
                Yield row

                ' Each child stays open until its whole subtree has been yielded, so one open
                ' folder is held per level of the current path. If enumeration stops early, the
                ' Using blocks still dispose them.
                Using folder As Folder = fromHere.ChildFolderFromID(row.EntryID, Flags.ContainerOpenEntryFlags.MAPI_BEST_ACCESS)
                    For Each childRow In WalkTreeProcessor(folder, propsToGet, depth + 1, isPst)
                        Yield childRow
                    Next
                End Using
            Next
        End If
    End Function

    Public Iterator Function SearchAssociated(SearchQuery As String,
                                   Recurse As Boolean,
                                   ParamArray PropertiesToReturn As Tags()) As IEnumerable(Of MessageRow)

        ' Passing Nothing gives the date tag its zero value and both dates Date.MinValue. How
        ' those values are read is left to GetMessagesProcessor.
        For Each Message In SearchAssociated(SearchQuery, Nothing, Nothing, Nothing, Recurse, PropertiesToReturn)
            Yield Message
        Next

    End Function

    Public Function SearchAssociated(SearchQuery As String, dateFilterTag As TagTypes.Dates, OnOrAfter As Date, OnOrBefore As Date, Recurse As Boolean, ParamArray PropertiesToReturn As Tags()) As IEnumerable(Of MessageRow)
        Return SearchContents(True, SearchQuery, dateFilterTag, OnOrAfter, OnOrBefore, Recurse, PropertiesToReturn)
    End Function

    Public Function Search(SearchQuery As String, dateFilterTag As TagTypes.Dates, OnOrAfter As Date, OnOrBefore As Date, Recurse As Boolean, ParamArray PropertiesToReturn As Tags()) As IEnumerable(Of MessageRow)
        Return SearchContents(False, SearchQuery, dateFilterTag, OnOrAfter, OnOrBefore, Recurse, PropertiesToReturn)
    End Function

    Private Iterator Function SearchContents(associated As Boolean,
                   SearchQuery As String,
                   dateFilterTag As TagTypes.Dates,
                   OnOrAfter As Date,
                   OnOrBefore As Date,
                   Recurse As Boolean,
                   ParamArray PropertiesToReturn As Tags()) As IEnumerable(Of MessageRow)

        UpdateLastUseOfInterface()

        ' Because this is an iterator, parsing and the unknown-property exceptions below surface
        ' only when enumeration starts, not at the call.
        Dim ParsedResultFromQuery = Parser.Parse(SearchQuery)

        'Parse out any properties in the message itself from those properties of its attachments (recipients
        'have their own singleton class filter).
        'Store the dictionary in the class too.

        Dim p As New Dictionary(Of Tags, String)

        'Include all attachment props
        Dim attDict As New Dictionary(Of Tags, String)

        'Include all recipient props
        Dim recipDict As New Dictionary(Of Tags, String)


        ' Each name maps to a tag, and a FromPropName result of 0 means no match, which aborts the
        ' search. Keys are tags, so a property named twice is kept once.
        For Each name In ParsedResultFromQuery.PropertyNames.NormalNames
            Dim tag = PropTag.FromPropName(name)
            If tag = 0 Then
                Throw New KeyNotFoundException($"The property {name} could not be matched to a known prop ID in the Mapi.NET.Tags enumeration.")
            Else
                p(tag) = name
            End If
        Next

        'Add all attach props (hasattach will be required for the two-step).

        For Each name In ParsedResultFromQuery.PropertyNames.AttachNames
            Dim tag = PropTag.FromPropName(name)
            If tag = 0 Then
                Throw New KeyNotFoundException($"The property {name} could not be matched to a known prop ID in the Mapi.NET.Tags enumeration.")
            Else
                attDict(tag) = name
                ' Any attachment property forces PR_HASATTACH into the fetched columns, even when
                ' the query names no message property.
                If Not p.ContainsKey(Tags.PR_HASATTACH) Then
                    p(Tags.PR_HASATTACH) = "PR_HASATTACH"
                End If
            End If
        Next

        'Add all recip props.

        For Each name In ParsedResultFromQuery.PropertyNames.RecipNames
            Dim tag = PropTag.FromPropName(name)
            If tag = 0 Then
                Throw New KeyNotFoundException($"The property {name} could not be matched to a known prop ID in the Mapi.NET.Tags enumeration.")
            Else
                recipDict(tag) = name
            End If
        Next

        'Add entryid and all ptp-returned props to the list of props. Ensure no duplicates.

        If Not p.ContainsKey(Tags.PR_ENTRYID) Then
            ' PR_ENTRYID is always included. The same key set is also passed to IterateSubfolders,
            ' whose row EntryID is used to open each subfolder.
            p(Tags.PR_ENTRYID) = "PR_ENTRYID"
        End If

        ' Caller-requested properties are added after the query's own ones, and any already
        ' present are skipped. New entries store the enum name as their string.
        For Each prop As Tags In PropertiesToReturn
            If Not p.ContainsKey(prop) Then
                p(prop) = prop.ToString
            End If
        Next

        ' Binds the parsed query, column keys and date bounds once, so the same matching runs for
        ' this folder and every subfolder.
        Dim OuterLoop As New Func(Of Folder, IEnumerable(Of MessageRow))(
                    Function(f) GetMessagesProcessor(f, associated, ParsedResultFromQuery, p.Keys, dateFilterTag, OnOrAfter, OnOrBefore))

        'Yield from this folder first.
        For Each MessageRow In OuterLoop(Me)
            Yield MessageRow
        Next

        'Yield from all subfolders combined.
        For Each folder In IterateSubfolders(Recurse, 20, p.Keys)
            ' Each subfolder is opened through the store by entry ID and closed once its matches
            ' have been yielded.
            Using subfolder = Store.FolderFromID(folder.EntryID, Flags.StoreOpenEntryFlags.MAPI_BEST_ACCESS)
                For Each MessageRow In OuterLoop(subfolder)
                    Yield MessageRow
                Next
            End Using
        Next
    End Function

    Public Iterator Function Search(
                        SearchQuery As String,
                        Recurse As Boolean,
                        ParamArray PropertiesToReturn As Tags()) As IEnumerable(Of MessageRow)

        ' Delegates with no date filter, in the same way as the three-argument SearchAssociated
        ' overload.
        For Each Message In Search(SearchQuery, Nothing, Nothing, Nothing, Recurse, PropertiesToReturn)
            Yield Message
        Next

    End Function


End Class
