' Keeps an in-memory cache of the MAPI properties of one IMAPIProp and offers typed getters and
' setters over it. Reads go through HasProp and the RefreshProps overloads, which fill a
' ConcurrentDictionary keyed by full PropTag. RefreshPropsInternal fetches the values with
' GetProps and records which tags exist in a tag set. Writes go through the Prop setters or the
' typed setters, which store the new value and mark its tag dirty. SaveChangesInternal later
' pushes dirty values with SetProps or streams, deletes tags whose cached value is Nothing, and
' commits. Two lock objects guard the dirty set and the tag set, and the Initializing flag stops
' values loaded from the store from being marked dirty.
Imports System.Collections.Concurrent
Imports System.Text
Imports Mapi.NET.COM
Imports Mapi.NET.EIDs
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags, Mapi.NET.Flags.MapiConstants
Imports Mapi.NET.MapiGuids
Imports Mapi.NET.Structs
Imports Mapi.NET.StructuredStorage
Imports Mapi.NET.TagTypes, Mapi.NET.Tags
Imports Mapi.NET.Unmanaged
Imports Mapi.NET.Utils
Imports SettingsManager

Namespace Wrappers
    ''' <summary>
    ''' Wrapper class for working with MAPI property base objects
    ''' </summary>
    Partial Public MustInherit Class MapiProps
        Implements IEnumerable(Of PropValue)

#Region "Internal Classes"

        ''' <summary>
        ''' Bit flags that callers combine with Or. TryGetValue tests each one with And, so any mix
        ''' of them can be requested in a single call.
        ''' </summary>
        <System.Flags>
        Public Enum CoercionOptions As Integer
            None = &H0
            ''' <summary>
            ''' Becomes the Boolean passed to PropValue.Value, so integer values are returned as
            ''' unsigned types.
            ''' </summary>
            ReturnUnsignedIntegers = &H1
            ReturnBinaryAsString = &H2
            ReturnStringAsBinary = &H4
            ' The query parser's name: the value is wanted as text, so binary bodies (PR_HTML) are decoded.
            ForceUnicode = ReturnBinaryAsString
        End Enum

#End Region

#Region "Variables"

        ''' <summary>
        ''' Maps a full tag (ID plus type) to its cached value. A key whose value is Nothing means
        ''' the tag was requested but not yet filled, or that a delete is pending (see
        ''' DeletedProps). The constructor that takes another MapiProps shares this same dictionary
        ''' instance.
        ''' </summary>
        Protected Friend _props As ConcurrentDictionary(Of PropTag, PropValue)
        ''' <summary>
        ''' Tags known to exist on the object. It is guarded by _propTagsLocker in most places but
        ''' not in PropExplicit or TryGetValue.
        ''' </summary>
        Protected _propTags As HashSet(Of Tags)
        ''' <summary>
        ''' Tags changed in memory since the last successful save. It is guarded by
        ''' _dirtyPropsLocker and emptied only at the end of SaveChangesInternal.
        ''' </summary>
        Private _dirtyProps As HashSet(Of PropTag)
        ''' <summary>
        ''' Set to True for the duration of RefreshPropsInternal so that values copied in from the
        ''' store through the Prop setters are not added to _dirtyProps.
        ''' </summary>
        Protected Initializing As Boolean
        ''' <summary>
        ''' Is Nothing for objects built with the NoPropObject constructor. Members that use ?. or
        ''' test for Nothing then work on the cache alone.
        ''' </summary>
        Protected _mapiProp As IMAPIProp
        Private ReadOnly _dirtyPropsLocker As New Object
        Private ReadOnly _propTagsLocker As New Object

        ''' <summary>
        ''' Number of extra GetProps attempts that RefreshPropsInternal makes while the call keeps
        ''' returning the retry error code. The shared constructor overwrites this from settings.
        ''' </summary>
        Friend Shared __networkErrorRetryCount As Integer = 5
        ''' <summary>
        ''' Pause in milliseconds before each of those retries. The shared constructor also loads
        ''' this from settings.
        ''' </summary>
        Friend Shared __networkErrorRetryDelayMS As Integer = 500

        ''' <summary>
        ''' Child settings section named "MapiProps". Both retry values are read from it.
        ''' </summary>
        Public Shared ReadOnly MapiPropsSettings As CustomSettings

#End Region

#Region "Shared Defaults"

        ''' <summary>
        ''' Reads each retry value with its built-in default, then writes the value back. After the
        ''' first run the setting exists even if it was never configured, for example the retry
        ''' count becomes 5 when nothing is stored.
        ''' </summary>
        Shared Sub New()
            MapiPropsSettings = Utils.Utils.Settings.ChildSettings("MapiProps")
            __networkErrorRetryCount = MapiPropsSettings.GetValue(Of Integer)("NetworkErrorRetryCount", 5)
            MapiPropsSettings.SetValue(Of Integer)("NetworkErrorRetryCount", __networkErrorRetryCount)
            __networkErrorRetryDelayMS = MapiPropsSettings.GetValue(Of Integer)("NetworkErrorRetryDelayMS", 500)
            MapiPropsSettings.SetValue(Of Integer)("NetworkErrorRetryDelayMS", __networkErrorRetryDelayMS)
        End Sub

        ''' <summary>
        ''' Default tag lists. RefreshPropsInternal asks for one of them when the caller names no
        ''' tags, and falls back to one of them for the tag set when GetPropList fails. This one
        ''' applies to a store whose MDBType is 3.
        ''' </summary>
        Private Shared __defaultPublicFolderStoreProps() As Tags = {&H66C30003UI, &H3D150102UI, &H35E70102UI, &H66300102UI, &H35E00102UI, &H35E50102UI, &H66A10003UI, &H66250102UI, &HFFE0003UI, &HFF70003UI, &H66260102UI, &H3004001FUI, &H3001001FUI, &H6633001EUI, &H66180003UI, &H66310102UI, &H34140102UI, &HFFF0102UI, &H66200102UI, &HFFB0102UI, &H6632000BUI, &H340E0003UI, &HFF90102UI, &H300B0102UI, &HFFA0102UI, &H340F0003UI, &H66190102UI, &H661A001EUI}
        ''' <summary>
        ''' Shorter list for a store with MDBType 3. It is tried second when GetProps rejects the
        ''' full list with &amp;H80070057.
        ''' </summary>
        Private Shared __defaultPublicFolderStorePropsLite() As Tags = {&H3D150102UI, &H35E00102UI, &H66250102UI, &HFFE0003UI, &H3001001FUI, &H66310102UI, &H34140102UI, &H66200102UI, &HFFB0102UI, &H6632000BUI, &H340E0003UI, &HFF90102UI, &H300B0102UI, &HFFA0102UI, &H340F0003UI}
        ''' <summary>
        ''' Default list for a store whose MDBType is 2.
        ''' </summary>
        Private Shared __defaultMailboxStoreProps() As Tags = {&H66C30003UI, &H3D150102UI, &H66A10003UI, &HFFE0003UI, &HFF70003UI, &H3001001FUI, &H34140102UI, &HFFF0102UI, &H66200102UI, &HFFB0102UI, &H6632000BUI, &H340E0003UI, &HFF90102UI, &H300B0102UI, &HFFA0102UI, &H340F0003UI, &H66190102UI, &H661A001EUI}

        ''' <summary>
        ''' Default lists for folder, message and address-entry objects. The EntryID type picks
        ''' which one is used.
        ''' </summary>
        Private Shared __mapiFolderProps() As Tags = {&HFFF0102UI, &H66380003UI, &HE080003UI, &HE080014UI, &H3004001FUI, &H1A001EUI, &H671D0102UI, &H3001001FUI, &H360A000BUI, &H66380003UI, &H3FE6000BUI, &H30080040UI, &HFFE0003UI, &H30070040UI, &H66B5001FUI, &HE090102UI, &HFFB0102UI, &H36020003UI, &H6644001EUI, &H66980102UI, &H340D0003UI}
        Private Shared __mapiMessageProps() As Tags = {&HFFF0102UI, &HFFFC0102UI, &H390040UI, &H30070040UI, &H1A001FUI, &HE070003UI, &HE080003UI, &HE170003UI, &H780F0102UI, &H37001EUI, &H30080040UI, &HFFE0003UI, &HE1B000BUI, &H300B0102UI, &HE060040UI, &H3FF8001FUI, &HC1A001EUI, &H5D01001FUI, &HC190102UI, &HC1F001EUI, &H340D0003UI}
        Private Shared __mapiAddrEntryProps() As Tags = {&HFFF0102UI, &H3A00001EUI, &H3002001EUI, &H3004001EUI, &H3001001FUI, &H3003001EUI, &H8C6D0102UI, &H800F101FUI, &H3A06001FUI, &H30080040UI, &H3A0F001FUI, &HFFE0003UI, &H39FE001EUI, &H39000003UI, &H39050003UI, &H340D0003UI}

#End Region

        ''' <summary>
        ''' Builds a cache-only object with no interface. The argument must be True, and False
        ''' throws. Each call that reaches the store is then skipped or guarded.
        ''' </summary>
        Protected Sub New(NoPropObject As Boolean)
            If NoPropObject = False Then Throw New ArgumentException($"Error:  Cannot create instance of MapiProps without an instance of IMapiProps. @New: {System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName}->{System.Reflection.MethodBase.GetCurrentMethod().Name}")

            _props = New ConcurrentDictionary(Of PropTag, PropValue)
            _dirtyProps = New HashSet(Of PropTag)
            _propTags = New HashSet(Of Tags)
        End Sub

        ''' <summary>
        ''' The delegate is invoked once, right away, and its result becomes the interface.
        ''' </summary>
        Protected Sub New(itemFromID As Func(Of IMAPIProp))
            _props = New ConcurrentDictionary(Of PropTag, PropValue)
            _dirtyProps = New HashSet(Of PropTag)
            _propTags = New HashSet(Of Tags)
            _mapiProp = itemFromID.Invoke
        End Sub

        Protected Sub New(mapiprop As IMAPIProp)
            _props = New ConcurrentDictionary(Of PropTag, PropValue)
            _dirtyProps = New HashSet(Of PropTag)
            _propTags = New HashSet(Of Tags)
            _mapiProp = mapiprop
        End Sub

        ''' <summary>
        ''' Reuses the other object's cache dictionary and interface, but starts with its own empty
        ''' dirty and tag sets. Values cached through either object are visible to both, while dirty
        ''' tracking stays separate.
        ''' </summary>
        Protected Sub New(props As MapiProps)
            _props = props._props
            _dirtyProps = New HashSet(Of PropTag)
            _propTags = New HashSet(Of Tags)
            _mapiProp = props._mapiProp
        End Sub

        ''' <summary>
        ''' Swaps the interface without clearing the cache, so values cached from the old interface
        ''' stay until a refresh.
        ''' </summary>
        Protected Sub SetIMapiPropInterface(prop As IMAPIProp)
            _mapiProp = prop
        End Sub

        ''' <summary>
        ''' Gives back the wrapped interface, which is Nothing for a cache-only object.
        ''' </summary>
        Public Shared Narrowing Operator CType(v As MapiProps) As IMAPIProp
            Return v._mapiProp
        End Operator

        ''' <summary>
        ''' Gets all of the PropTags (PropID and PropTypes)
        ''' </summary>
        Public ReadOnly Property PropTags As PropTag()
            Get
                ' Each member starts by touching the interface through UpdateLastUseOfInterface.
                ' The ?. skips this when there is no interface.
                _mapiProp?.UpdateLastUseOfInterface()
                SyncLock _propTagsLocker
                    ' Copies the set under the lock, so callers get a snapshot that later
                    ' refreshes do not change.
                    Return _propTags.Select(Function(__) CType(__, PropTag)).ToArray
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Gets all of the PropID Tags (PropID and no PropType)
        ''' </summary>
        Public ReadOnly Property PropIDTags As Tags()
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                SyncLock _propTagsLocker
                    Return _propTags.ToArray
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Gets the PropIDs
        ''' </summary>
        Public ReadOnly Property PropIDs As UShort()
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                SyncLock _propTagsLocker
                    ' The property ID is the upper 16 bits of the tag. For example &H3001001F
                    ' gives &H3001.
                    Return _propTags.Select(Function(__) CUShort(CUInt(__) >> 16)).ToArray
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Gets the number of properties currently loaded in memory
        ''' </summary>
        Public ReadOnly Property PropCount As Integer
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                ' Counts every dictionary entry, including keys whose value is Nothing.
                Return _props.Count
            End Get
        End Property

        ''' <summary>
        ''' A partial result with ErrorsReturned is accepted the same as success, so the returned
        ''' array may hold entries for IDs that did not resolve. Any other failure throws with the
        ''' interface's last-error details.
        ''' </summary>
        Public Function GetNamedPropsFromIDs(tags As Tags()) As NamedProp()
            _mapiProp?.UpdateLastUseOfInterface()
            Dim names As NamedProp() = Nothing
            Dim hr = _mapiProp.GetNamesFromIDs(tags, Nothing, 0, names)

            If hr.Success OrElse hr.ErrorsReturned Then
                Return names
            Else
                ' throw
                Throw hr(AddressOf _mapiProp.GETLASTERROR)
            End If
        End Function

        ''' <summary>
        ''' Same as the Tags overload, but takes raw UInteger tags.
        ''' </summary>
        Public Function GetNamedPropsFromIDs(tags As UInteger()) As NamedProp()
            _mapiProp?.UpdateLastUseOfInterface()
            Dim names As NamedProp() = Nothing
            Dim hr = _mapiProp.GetNamesFromIDs(tags, Nothing, 0, names)

            If hr.Success OrElse hr.ErrorsReturned Then
                Return names
            Else
                ' throw
                Throw hr(AddressOf _mapiProp.GETLASTERROR)
            End If
        End Function

        ''' <summary>
        ''' Resolves one tag. FirstOrDefault gives Nothing when the returned array is empty.
        ''' </summary>
        Public Function GetNamedPropFromID(tag As UInteger) As NamedProp
            _mapiProp?.UpdateLastUseOfInterface()
            Dim names As NamedProp() = Nothing
            Dim hr = _mapiProp.GetNamesFromIDs({CType(tag, Tags)}, Nothing, 0, names)

            If hr.Success OrElse hr.ErrorsReturned Then
                Return names.FirstOrDefault
            Else
                ' throw
                Throw hr(AddressOf _mapiProp.GETLASTERROR)
            End If
        End Function

        ''' <summary>
        ''' Gets the PropID for a given Named Property
        ''' </summary>
        ''' <param name="NamedPropGuid">The GUID of the named property</param>
        ''' <param name="NamedPropID">The name of the property</param>
        ''' <returns>PropTag - Type will always be "Long"</returns>
        Public Function GetIDFromName(NamedPropGuid As System.Guid, NamedPropID As String, PropType As PROP_TYPE, Optional CreateIfNotExist As Boolean = False) As PropTag
            ' The property type is ORed onto the returned ID. For example, an ID of &H80230000
            ' with a type of &H001F gives &H8023001F.
            _mapiProp?.UpdateLastUseOfInterface()
            Dim name As New NamedProp(NamedPropGuid, NamedPropID),
                _ids As UInteger(),
                opt As GetIdsFromNamesFlags = 0
            ' With Create, the store assigns an ID to a name it does not know yet. Without it, an
            ' unknown name comes back as a failure and throws.
            If CreateIfNotExist = True Then opt = GetIdsFromNamesFlags.Create
            Dim _hr = _mapiProp.GetIDsFromNames({name}, opt, _ids)

            If _hr.Success Then
                Return CType(_ids(0) Or CUInt(PropType), PropTag)
            Else
                Throw _hr(AddressOf _mapiProp.GETLASTERROR)
            End If
        End Function

        ''' <summary>
        ''' Gets the PropID for a Named Property given by its numeric ID (MNID_ID)
        ''' </summary>
        Public Function GetIDFromName(NamedPropGuid As System.Guid, NamedPropID As Integer, PropType As PROP_TYPE, Optional CreateIfNotExist As Boolean = False) As PropTag
            ' Numeric-ID names go through GetIDsFromNames. Only the first ID is used, and the
            ' requested type is ORed onto it.
            Return CType(GetIDsFromNames(CreateIfNotExist, New NamedProp(NamedPropGuid, NamedPropID))(0).Prop Or CUInt(PropType), PropTag)
        End Function

        ''' <summary>
        ''' IDs come back exactly as the store returns them, with no type ORed on. A Nothing or
        ''' empty name list is replaced by a single NamedProp.Null, so the call is never made with
        ''' zero names.
        ''' </summary>
        Public Function GetIDsFromNames(CreateIfNotExist As Boolean, ParamArray Names() As NamedProp) As PropTag()
            _mapiProp?.UpdateLastUseOfInterface()
            Dim opt As GetIdsFromNamesFlags = 0
            If CreateIfNotExist = True Then opt = GetIdsFromNamesFlags.Create
            If Names Is Nothing OrElse Names.Length = 0 Then Names = {NamedProp.Null}
            Dim ids() As UInteger
            Dim hr = _mapiProp.GetIDsFromNames(Names, opt, ids)

            If hr.Success Then
                Return ids.Select(Function(id) CType(id, PropTag)).ToArray
            Else
                ' throw
                Throw hr(AddressOf _mapiProp.GETLASTERROR)
            End If
        End Function

        Public ReadOnly Property StoreSupportMask As PR_STORE_SUPPORT_MASK
            Get
                ' The mask is read through Int32Prop, which returns 0 when the tag is absent, so a
                ' missing mask reads as no bits set.
                Return CType(Int32Prop(&H340D0003), PR_STORE_SUPPORT_MASK)
            End Get
        End Property

        Public ReadOnly Property StoreSupportsUnicode As Boolean
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                ' HasProp loads the mask tag if needed. An error value counts as absent, so the
                ' result is False.
                If HasProp(&H340D0003UI) Then
                    Dim supportMask = Int32Prop(&H340D0003)
                    ' This is a single-bit test. For example, a mask of &H40005 And &H40000 equals
                    ' &H40000, so the result is True, while &H5 gives False.
                    If (supportMask And &H40000) = &H40000 Then Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns True if the property exists, else False
        ''' </summary>
        Public Function HasProp(propTag As Tags, Optional ErrorsOk As Boolean = False) As Boolean
            ' Looks up the exact tag, type included. On a miss it asks the overridable
            ' RefreshProps for just that tag. That refresh leaves a key mapped to Nothing even
            ' when the store has no value, so the next call does not go back to the store.
            _mapiProp?.UpdateLastUseOfInterface()
            If Not _props.ContainsKey(propTag) Then
                If _mapiProp IsNot Nothing Then RefreshProps(propTag)
            End If
            ' A key mapped to Nothing counts as absent. An error value counts as absent unless
            ' ErrorsOk is True.
            If _props.ContainsKey(propTag) AndAlso _props(propTag) IsNot Nothing Then
                If ErrorsOk Then
                    Return True
                Else
                    Return Not _props(propTag).IsError
                End If
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns True if the property exists, else False
        ''' </summary>
        Public Function HasPropID(propTag As Tags) As Boolean
            ' Matches on the property ID only, so any type counts. For example, asking for
            ' &H3001001F is satisfied by a cached &H3001001E. It refreshes through
            ' RefreshPropsInternal directly rather than the overridable RefreshProps, and error
            ' values count as present.
            _mapiProp?.UpdateLastUseOfInterface()
            If Not _props.Any(Function(__) __.Key.ID = propTag >> 16) Then
                If _mapiProp IsNot Nothing Then RefreshPropsInternal({propTag})
            End If
            Return _props.Any(Function(__) __.Key.ID = propTag >> 16 AndAlso __.Value IsNot Nothing)
        End Function

        ''' <summary>
        ''' Opens the property as an IMAPITable, wraps it, and releases the raw IUnknown once the
        ''' wrapper holds it. The wrapper is disposed as soon as FromIMAPITable returns. A failed
        ''' open returns Nothing instead of throwing.
        ''' </summary>
        Public Function OpenPropTable(propTag As Objects, Optional Modify As Boolean = False) As MapiTable(Of TableRow)
            _mapiProp?.UpdateLastUseOfInterface()
            Dim view As IUnknown
            Dim propTable As IMAPITable
            Dim modifyFlags As OpenPropertyFlags = 0
            If Modify = True Then modifyFlags = MAPI_MODIFY
            Dim hr = _mapiProp.OpenProperty(Of IUnknown)(propTag, MapiGuids.Guids.IID_IMAPITable, 0, modifyFlags, view)

            If hr.Success Then
                propTable = New IMAPITable(view)
                view.Release()
                Using propTable
                    Return MapiTable(Of TableRow).FromIMAPITable(propTable)
                End Using
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Gets the value of a property
        ''' </summary>
        ''' <param name="proptag">PropTag:  The PropTag of the property you want to look up.  You must include the proper prop type</param>
        ''' <value>PropValue class object</value>
        ''' <returns>the single PropValue class that matched the proptag and specific type</returns>
        Default Public Property PropByID(proptag As PropTag) As PropValue
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                ' HasProp checks the exact tag, while the lookup below only needs a matching ID. A
                ' value cached under another type of the same ID is returned even if this refresh
                ' finds nothing for the exact type.
                If Not HasProp(CType(proptag, Tags)) AndAlso _mapiProp IsNot Nothing Then RefreshProps(CType(proptag, Tags))
                ' Returns the first non-Nothing entry with the same ID, whatever its type. Returns
                ' Nothing when there is none.
                Return _props.FirstOrDefault(Function(__) __.Key.ID = proptag.ID AndAlso __.Value IsNot Nothing).Value
            End Get
            Set(value As PropValue)
                ' Writes go through the Prop setter, so the tag is marked dirty.
                Prop(proptag) = value
            End Set
        End Property

        ''' <summary>
        ''' Checks whether a PropID exists in the store with a valid value.  Returns True if it is set on the store and False if not
        ''' </summary>
        Public ReadOnly Property IsNullEmptyOrNonExistent(tag As Tags) As Boolean
            Get
                ' The checks run from cheapest to most specific: no value for the ID, no
                ' PropValue, a Nothing raw value, then an empty array or an empty string. Any
                ' other value, zero included, counts as set.
                If HasPropID(tag) = False Then Return True
                If Prop(tag) Is Nothing Then Return True
                If Prop(tag)(False) Is Nothing Then Return True
                With Prop(tag)
                    If TypeOf .Value(False) Is Array AndAlso CType(.Value(False), Array).Length = 0 Then
                        Return True
                    ElseIf TypeOf .Value(False) Is String AndAlso String.IsNullOrEmpty(.Value(False)) Then
                        Return True
                    Else
                        Return False
                    End If
                End With
            End Get
        End Property

        ''' <summary>
        ''' Checks if the PropTag or PropID exists in the store with an error status.
        ''' </summary>
        Public Function IsError(proptag As Tags) As Boolean
            _mapiProp?.UpdateLastUseOfInterface()
            If HasProp(proptag) Then
                Return _props(proptag).IsError
            End If
        End Function

        ''' <summary>
        ''' Re-fetches props from mapiprop object
        ''' </summary>
        ''' <param name="PropsToGet">An optional ParamArray of PROPTAGs to fetch.  If nothing is passed, then all properties will be re-fetched</param>
        Public Sub RefreshProps(ParamArray PropsToGet() As Tags)
            ' An empty ParamArray reaches the IEnumerable overload as an empty sequence, which
            ' RefreshPropsInternal treats as a request to reload everything.
            _mapiProp?.UpdateLastUseOfInterface()
            RefreshProps(CType(PropsToGet, IEnumerable(Of Tags)))
        End Sub

        ''' <summary>
        ''' Copies props to a provided destination object
        ''' </summary>
        ''' <param name="toObject">The destination object to copy to</param>
        ''' <param name="OverwriteExistingProps">
        ''' If True (the default), then this function will overwrite any pre-existing data in the destination object</param>
        ''' <param name="propsToExclude">A ParamArray of PropTag properties to exclude from the copy</param>
        Protected Sub CopyToInternal(toObject As IMAPIProp, OverwriteExistingProps As Boolean, ByRef problems As Dictionary(Of Tags, HResult), ParamArray propsToExclude As PropTag())
            ' Copies the whole object, except the excluded tags, to the destination. An empty
            ' exclusion list becomes Nothing so that nothing is excluded. A problems dictionary
            ' passed in keeps its entries; each problem tag is added or overwritten, and only
            ' problems with a nonzero code are recorded.
            _mapiProp?.UpdateLastUseOfInterface()
            Dim pf() As Problem
            Dim flags As CopyToFlags = 0
            If OverwriteExistingProps = False Then flags = CopyToFlags.CopyToDontOverwriteProps
            If problems Is Nothing Then problems = New Dictionary(Of Tags, HResult)
            If propsToExclude IsNot Nothing AndAlso propsToExclude.Length = 0 Then propsToExclude = Nothing

            Dim _hr = _mapiProp.CopyTo(Nothing, propsToExclude, IntPtr.Zero, Nothing, MapiGuids.Guids.IID_IMessage, toObject, flags, pf)

            If _hr.Success = True Then
                If pf IsNot Nothing Then
                    For Each prob In pf.Where(Function(__) __.ErrorCode <> 0)
                        problems(prob.Tag) = prob.ErrorCode
                    Next
                End If
            Else
                Throw _hr(AddressOf _mapiProp.GETLASTERROR)
            End If
        End Sub

        ''' <summary>
        ''' The problems argument is always replaced by a new dictionary. Each reported problem is
        ''' keyed by the requested tag with the same ID, found by comparing the upper 16 bits. For
        ''' example, a problem on &amp;H12340002 with &amp;H1234001F requested is stored under
        ''' &amp;H1234001F. A failed call throws without last-error details.
        ''' </summary>
        Protected Sub CopyPropsInternal(toObject As IMAPIProp, objectInterfaceGuid As Guid, Flags As CopyToFlags, propsToCopy As Tags(), ByRef problems As Dictionary(Of Tags, HResult))
            _mapiProp?.UpdateLastUseOfInterface()
            Dim _problems() As Problem
            Dim _hr = _mapiProp.CopyProps(propsToCopy, IntPtr.Zero, Nothing, objectInterfaceGuid, toObject, Flags, _problems)

            problems = New Dictionary(Of Tags, HResult)

            If _hr.Success Then
                For Each prob In _problems.Where(Function(__) __.ErrorCode <> 0)
                    If propsToCopy.Any(Function(__) (__ And &HFFFF0000) = (prob.Tag And &HFFFF0000)) Then problems(propsToCopy.First(Function(__) (__ And &HFFFF0000) = (prob.Tag And &HFFFF0000))) = prob.ErrorCode
                Next
            Else
                Throw _hr(Nothing)
            End If
        End Sub

        Protected Sub RefreshPropsInternal(PropsToGet As Tags())
            _mapiProp?.UpdateLastUseOfInterface()
            RefreshPropsInternal(PropsToGet.AsEnumerable)
        End Sub

        ''' <summary>
        ''' Refreshes the property cache from the store
        ''' </summary>
        ''' <param name="PropsToGet">One or more prop tags you wish to populate</param>
        Protected Sub RefreshPropsInternal(PropsToGet As IEnumerable(Of Tags))
            ' Without an interface the cache is left as it is.
            If _mapiProp Is Nothing Then Return
            _mapiProp.UpdateLastUseOfInterface()
            Dim propArray() As PropValue
            Dim propTagArray() As Tags
            Dim propCount As Integer = 0
            Dim firstEntryID As EntryID
            Dim isPublicFolderStore As Boolean
            Dim isFolder As Boolean

            ' Stays True until the Finally block, even when a call throws. This keeps the Prop
            ' setter calls below from marking loaded values dirty.
            Initializing = True
            Try
                Dim hr As HResult

                SyncLock _dirtyPropsLocker
                    ' Reloading everything discards every cached value and every unsaved edit. A
                    ' targeted reload only discards the named tags: each one is removed from the
                    ' dirty set and mapped to Nothing, so HasProp now finds the key and does not
                    ' refresh again.
                    If PropsToGet Is Nothing OrElse PropsToGet.Count = 0 Then
                        _dirtyProps.Clear()
                        _props.Clear()
                    Else
                        ' you told me to get only specific props/proptags
                        ' so I'm going to wipe those out
                        For Each tag In PropsToGet
                            If _dirtyProps.Contains(tag) Then _dirtyProps.Remove(tag)
                            _props(tag) = Nothing
                        Next
                    End If
                End SyncLock

                ' 1) Call GetProps for PR_ENTRYID
                hr = _mapiProp.GetProps({PR_ENTRYID}, 0, propArray)
                ' The object's entry ID is read first because its type decides the default tag
                ' list. If this call fails, firstEntryID stays Nothing and the request list is
                ' left as given.
                If hr.Success Then firstEntryID = propArray.FirstOrDefault?.AsEntryID

                ' 2) If PropsToGet is empty, default it based on type
                If firstEntryID IsNot Nothing AndAlso (PropsToGet Is Nothing OrElse PropsToGet.Any = False) Then
                    Select Case firstEntryID.EntryIDType

                        Case EntryIDTypes.ExchangeFolder
                            PropsToGet = __mapiFolderProps
                            isFolder = True
                        Case EntryIDTypes.ExchangeMessage
                            PropsToGet = __mapiMessageProps
                        Case EntryIDTypes.Store
                            Dim storeEID = CType(firstEntryID, StoreEntryID)
                            If storeEID.MDBType = CType(3, EntryIDStoreType) Then
                                PropsToGet = __defaultPublicFolderStoreProps
                                isPublicFolderStore = True
                            ElseIf storeEID.MDBType = CType(2, EntryIDStoreType) Then
                                PropsToGet = __defaultMailboxStoreProps
                            End If

                    End Select
                End If

                ' 3) get list of all available props from property cache
                SyncLock _propTagsLocker
                    ' The tag list is fetched only once, while the set is still empty. Later
                    ' refreshes keep adding to the existing set instead of re-listing.
                    If _propTags.Count = 0 Then
                        hr = _mapiProp.GetPropList(&H80000000, propTagArray)
                        If Not hr.Success Then
                            ' For any of these four failure codes, the object's EntryID type picks
                            ' a default tag list to stand in for the real list. A store with
                            ' MDBType other than 2 or 3 throws instead.
                            If (CInt(hr.MapiError) = &H80004005 OrElse CInt(hr.MapiError) = &H80070005 OrElse CInt(hr.MapiError) = &H8004010F OrElse CInt(hr.MapiError) = &H80040115) AndAlso Me.EntryID.EntryIDType = EntryIDTypes.Store Then
                                ' happens in a certain situation for pub folder stores with having > 5000 folders
                                Dim storeEID = CType(Me.EntryID, StoreEntryID)
                                If storeEID.MDBType = CType(3, EntryIDStoreType) Then
                                    ' public folder store
                                    _propTags = New HashSet(Of Tags)(__defaultPublicFolderStoreProps)
                                ElseIf storeEID.MDBType = CType(2, EntryIDStoreType) Then
                                    _propTags = New HashSet(Of Tags)(__defaultMailboxStoreProps)
                                Else
                                    ' throw
                                    Throw hr(AddressOf _mapiProp.GETLASTERROR)
                                End If
                            ElseIf (CInt(hr.MapiError) = &H80004005 OrElse CInt(hr.MapiError) = &H80070005 OrElse CInt(hr.MapiError) = &H8004010F OrElse CInt(hr.MapiError) = &H80040115) AndAlso Me.EntryID.EntryIDType = EntryIDTypes.ExchangeFolder Then
                                _propTags = New HashSet(Of Tags)(__mapiFolderProps)
                            ElseIf (CInt(hr.MapiError) = &H80004005 OrElse CInt(hr.MapiError) = &H80070005 OrElse CInt(hr.MapiError) = &H8004010F OrElse CInt(hr.MapiError) = &H80040115) AndAlso Me.EntryID.EntryIDType = EntryIDTypes.ExchangeMessage Then
                                _propTags = New HashSet(Of Tags)(__mapiMessageProps)
                            ElseIf (CInt(hr.MapiError) = &H80004005 OrElse CInt(hr.MapiError) = &H80070005 OrElse CInt(hr.MapiError) = &H8004010F OrElse CInt(hr.MapiError) = &H80040115) AndAlso Me.EntryID.EntryIDType = EntryIDTypes.AddrEntry Then
                                ' &H8004011E leaves the tag set empty without throwing, so the
                                ' next refresh tries GetPropList again. Every other code throws.
                                _propTags = New HashSet(Of Tags)(__mapiAddrEntryProps)
                            ElseIf CInt(hr.MapiError) = &H8004011E Then
                            Else
                                ' throw
                                Throw hr(AddressOf _mapiProp.GETLASTERROR)
                            End If
                        Else
                            ' Drops zero tags. And with ULong.MaxValue keeps every bit, so only a
                            ' tag of exactly 0 is removed.
                            Me._propTags = New HashSet(Of Tags)(propTagArray.Where(Function(__) (CUInt(__) And ULong.MaxValue) <> 0))
                        End If
                    End If

                    ' 4) call GetProps
                    hr = _mapiProp.GetProps(PropsToGet?.ToArray, &H80000000, propArray)
                    ' For a folder that fails with &H80004005, the request is cut to three tags
                    ' and tried once more.
                    If CInt(hr.MapiError) = &H80004005 AndAlso isFolder Then
                        PropsToGet = {&HFFF0102UI, &HE090102UI, &H3001001FUI}
                        hr = _mapiProp.GetProps(PropsToGet?.ToArray, &H80000000, propArray)
                    End If
                    ' propCount is reused here as the retry counter for the loop below.
                    propCount = 0
                    ' A store with MDBType 3 that rejects the list with &H80070057 steps down
                    ' twice. It first tries the shorter list, then a four-tag list.
                    If CInt(hr.MapiError) = &H80070057 AndAlso isPublicFolderStore Then
                        PropsToGet = __defaultPublicFolderStorePropsLite
                        hr = _mapiProp.GetProps(PropsToGet?.ToArray, &H80000000, propArray)
                        If CInt(hr.MapiError) = &H80070057 Then
                            PropsToGet = {&H35E00102UI, &H663C0102UI, &H66200102UI, &H340D0003UI}
                            hr = _mapiProp.GetProps(PropsToGet?.ToArray, &H80000000, propArray)
                        End If
                    End If
                    ' Retries only for &H80040115. With the defaults of 5 retries and 500 ms,
                    ' there are at most six GetProps calls and 2.5 seconds of sleep before the
                    ' last result is used.
                    While CInt(hr.MapiError) = &H80040115 AndAlso propCount < __networkErrorRetryCount
                        Threading.Thread.Sleep(__networkErrorRetryDelayMS)
                        hr = _mapiProp.GetProps(PropsToGet?.ToArray, &H80000000, propArray)
                        propCount += 1
                    End While

                    ' 6) if result, copy results to array
                    If hr.Success OrElse CInt(hr.MapiError) = &H40380 Then
                        ' The first pass adds the real tags that came back, skipping object and
                        ' error entries. This lets the second pass find a property's real type
                        ' when its value came back as an error.
                        For Each tagOrg In propArray.Select(Function(__) __.PropTag)
                            If tagOrg.Type = PROP_TYPE.PT_OBJECT OrElse tagOrg.Type = PROP_TYPE.PT_ERROR Then Continue For
                            _propTags.Add(tagOrg.Prop)
                        Next
                        For Each propItem In propArray
                            ' An error entry comes back with the error type in its tag. If a known
                            ' tag has the same ID, the entry is given that tag's type and stored
                            ' under that tag. For example, an error for ID &H1000 with &H1000001F
                            ' in the set is stored under &H1000001F, which is the key callers look
                            ' up.
                            If propItem.PropTag.Type = PROP_TYPE.PT_ERROR Then
                                Dim realProp = _propTags.FirstOrDefault(Function(__) __ >> 16 = propItem.PropTag.ID)
                                If realProp <> 0 Then
                                    propItem.ChangePropTagType(CType(realProp, PropTag).Type)
                                    ' The Prop setter re-enters _propTagsLocker, which SyncLock
                                    ' allows on the same thread. Since Initializing is True,
                                    ' nothing here is marked dirty.
                                    Prop(realProp) = propItem
                                Else
                                    Prop(propItem.PropTag) = propItem
                                End If
                            Else
                                Prop(propItem.PropTag) = propItem
                            End If
                        Next
                    Else
                        ' throw
                        Throw hr(AddressOf _mapiProp.GETLASTERROR)
                    End If
                End SyncLock
            Finally
                Initializing = False
            End Try
        End Sub

        ''' <summary>
        ''' Commits changes for props/streams that may have been changed
        ''' </summary>
        Protected Sub SaveChangesInternal(Optional Flags As SaveChangesFlags = SaveChangesFlags.KeepOpenReadWrite Or SaveChangesFlags.ForceSave)
            ' Without an interface nothing is saved and the dirty set is left as it is.
            If _mapiProp Is Nothing Then Return
            _mapiProp.UpdateLastUseOfInterface()
            Dim _hr As HResult

            ' A nonzero count converts to True.
            If DirtyCount Then
                Dim problems() As Problem

                Dim iter = 0
                Dim objectID = EntryIDProp(&HFFB0102)
                ' For a folder whose store type is 4, the last-modification time is set to the
                ' current UTC time. The DateProp setter marks it dirty before DirtyProps is read
                ' below, so it is saved together with the other changes.
                If TypeOf Me Is Folder Then
                    Dim thisFolder = CType(Me, Folder)
                    If thisFolder.Store.StoreType = CType(4, StoreType) Then
                        DateProp(PR_LAST_MODIFICATION_TIME) = DateTime.UtcNow
                    End If
                End If

                ' Multi-valued values of any size, and single values up to 1024 bytes, go in one
                ' SetProps call. Larger single values are streamed below. For example, an 800-byte
                ' binary goes through SetProps and a 3000-byte binary is streamed.
                Dim propArr = DirtyProps.Where(Function(__) __.PropTag.IsMultiValued OrElse __.Size <= 1024)
                If propArr.Count Then
                    _hr = _mapiProp.SetProps(problems, propArr.ToArray)
                    If Not _hr.Success Then
                        ' throw
                        Throw _hr(AddressOf _mapiProp.GETLASTERROR)
                    End If
                Else
                    Debug.WriteLine("noProps")
                End If

                ' The stream is opened for writing, with create when the tag is not yet known.
                ' Exactly Size bytes of the value are written.
                For Each propVal In DirtyProps.Where(Function(__) __.Size > 1024 AndAlso Not __.PropTag.IsMultiValued)
                    Using stream = PropStream(propVal.PropTag, False)
                        stream.Write(propVal.Bytes, 0, propVal.Size)
                        stream.Flush()
                    End Using
                Next
                ' Dirty tags whose cached value is Nothing are deleted one at a time. The result
                ' of each delete is ignored.
                For Each dProp In DeletedProps
                    Dim delProblems() As Problem
                    _mapiProp.DeleteProps({dProp}, delProblems)
                Next
            End If


            ' Runs even when nothing was dirty, so a call with no edits still commits the object.
            _hr = _mapiProp.SaveChanges(Flags)
            If Not _hr.Success Then
                'throw error
                Throw _hr(AddressOf _mapiProp.GETLASTERROR)
            End If

            ' The dirty set is cleared only after SaveChanges succeeds. Any throw above leaves it
            ' full, so a later save tries the same changes again.
            SyncLock (_dirtyPropsLocker)
                _dirtyProps.Clear()
            End SyncLock

        End Sub

        ''' <summary>
        ''' Asks the store to delete every tag in the tag set. For each tag the store reports as a
        ''' problem, the value is reset instead, unless the tag is in one of the first four Case
        ''' groups.
        ''' </summary>
        Public Sub RemoveAllProperties(Optional SaveChanges As Boolean = False)
            Dim problems() As Problem
            SyncLock _propTagsLocker
                _mapiProp.DeleteProps(_propTags.ToArray, problems)
            End SyncLock
            If problems IsNot Nothing Then
                For Each prob In problems
                    Select Case prob.Tag
                        Case &HE02001EUI, &HE02001FUI, &HE03001EUI, &HE03001FUI, &HE04001EUI, &HE04001FUI,
                               &H6644001EUI, &H6644001FUI, &H6656001EUI, &H6656001FUI

                        Case &HE080003UI, &HE080014UI, &HE170003UI, &HFF40003UI, &HFF70003UI, &HFFE0003UI,
                               &H340D0003UI, &H66390003UI, &H664B0014UI, &H664C0102UI, &H67480014UI, &H674A0014UI

                        Case &H30070040UI, &H30080040UI
                        Case &HE1B000BUI, &H663A000BUI, &H664A000BUI

                        Case Else
                            ' Blanks the value according to its type: an empty string, zero, the
                            ' 1601 FILETIME origin, or False. Types without a blank here are
                            ' skipped. The reset goes through the Prop setter and so is marked
                            ' dirty, and any exception for one tag is swallowed so the loop goes
                            ' on.
                            Try
                                Dim resetProp = Prop(prob.Tag)
                                Select Case CType(prob.Tag, PropTag).Type
                                    Case PROP_TYPE.PT_STRING8, PROP_TYPE.PT_UNICODE
                                        resetProp.String = ""
                                    Case PROP_TYPE.PT_LONG
                                        resetProp.Integer = 0
                                    Case PROP_TYPE.PT_I8
                                        resetProp.Long = 0L
                                    Case PROP_TYPE.PT_SHORT
                                        resetProp.Short = CShort(0)
                                    Case PROP_TYPE.PT_SYSTIME
                                        resetProp.Date = DateTime.FromFileTimeUtc(0L)
                                    Case PROP_TYPE.PT_BOOLEAN
                                        resetProp.Boolean = False
                                    Case Else
                                        Continue For
                                End Select
                                Prop(prob.Tag) = resetProp

                            Catch ex As Exception

                            End Try

                    End Select
                Next
            End If
            ' Calls the derived SaveChanges with RefreshCache set to False.
            If SaveChanges Then Me.SaveChanges(False)
        End Sub

        ''' <summary>
        ''' With an interface, the tags are deleted in the store right away, but their cache entries
        ''' stay. A single-tag delete that reports a problem throws that problem's code. The dirty
        ''' marks are cleared only when a problem array comes back and is empty. Without an
        ''' interface, the tags are removed from the dirty set, the cache and the tag set.
        ''' </summary>
        Protected Sub DeletePropsInternal(ParamArray propsToRemove() As Tags)
            _mapiProp?.UpdateLastUseOfInterface()
            SyncLock _dirtyPropsLocker
                Dim problems() As Problem
                If _mapiProp IsNot Nothing Then
                    ' this is to handle deleting props and also tracking what props are marked as dirty (being edited/changed but not saved)
                    Dim _hr = _mapiProp.DeleteProps(propsToRemove.ToArray, problems)
                    If _hr.Success = False Then
                        ' throw error
                        Throw _hr(AddressOf _mapiProp.GETLASTERROR)
                    Else
                        If propsToRemove.Length = 1 AndAlso problems IsNot Nothing AndAlso problems.Length Then
                            ' throw the error
                            Throw CType(problems(0).ErrorCode, HResult)(Nothing)
                        ElseIf problems IsNot Nothing AndAlso problems.Length = 0 Then
                            For Each tag In propsToRemove
                                If _dirtyProps.Contains(tag) Then _dirtyProps.Remove(tag)
                            Next
                        End If
                    End If
                Else
                    For Each tag In propsToRemove
                        If _dirtyProps.Contains(tag) Then _dirtyProps.Remove(tag)
                        If _props.ContainsKey(tag) Then _props.TryRemove(tag, Nothing)
                        SyncLock _propTagsLocker
                            If _propTags.Contains(tag) Then _propTags.Remove(tag)
                        End SyncLock
                    Next
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns the number of unsaved changes in the store's internal memory
        ''' </summary>
        Protected Friend ReadOnly Property DirtyCount As Integer
            Get
                ' Reads the set's count without taking _dirtyPropsLocker.
                _mapiProp?.UpdateLastUseOfInterface()
                Return _dirtyProps.Count
            End Get
        End Property

        ''' <summary>
        ''' Returns the list of dirty (unsaved) props in memory
        ''' </summary>
        Protected Friend ReadOnly Property DirtyProps As PropValue()
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                Dim dirtyList As New List(Of PropValue)
                SyncLock _dirtyPropsLocker
                    For Each dirtyTag In _dirtyProps
                        ' Only dirty tags that still have a value are returned. Dirty tags mapped
                        ' to Nothing show up in DeletedProps instead.
                        If _props(dirtyTag) Is Nothing = False Then dirtyList.Add(_props(dirtyTag))
                    Next
                End SyncLock

                Return dirtyList.ToArray
            End Get
        End Property

        Protected Friend ReadOnly Property DeletedProps As Tags()
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                Dim delList As New List(Of Tags)
                SyncLock _dirtyPropsLocker
                    For Each dirtyTag In _dirtyProps
                        ' A dirty tag whose cached value is Nothing is how a pending delete is
                        ' recorded. SaveChangesInternal deletes these tags from the store.
                        If _props(dirtyTag) Is Nothing Then delList.Add(dirtyTag)
                    Next
                End SyncLock

                Return delList.ToArray
            End Get
        End Property

        ''' <summary>
        ''' The point in time this message was created
        ''' </summary>
        Public ReadOnly Property CreationTime As DateTime
            Get
                ' Returning Nothing from a DateTime property gives DateTime.MinValue, so an absent
                ' time reads as MinValue rather than null.
                If HasProp(PR_CREATION_TIME) Then Return DateProp(PR_CREATION_TIME).Value
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The point in time this message was last modified
        ''' </summary>
        Public ReadOnly Property LastModificationTime As DateTime
            Get
                If HasProp(PR_LAST_MODIFICATION_TIME) Then Return DateProp(PR_LAST_MODIFICATION_TIME).Value
                Return Nothing
            End Get
        End Property

        Private _entryID As EntryID
        ''' <summary>
        ''' Returns the EntryID of this Mapi Property object (contact, appointment, email message, distribution list, folder, store, user account, etc.)
        ''' </summary>
        Public Overridable ReadOnly Property EntryID As EntryID
            Get
                ' Once an entry ID with a nonzero length is cached, it is reused without going to
                ' the store again. An empty one is looked up afresh on each call.
                If _entryID IsNot Nothing AndAlso _entryID.Length <> 0 Then Return _entryID
                ' Tag &H66700102 is preferred, then PR_ENTRYID from the cache, then a direct
                ' GetProps for PR_ENTRYID that does not go through the cache check. A cache-only
                ' object reaching the last step throws, because PropExplicit needs an interface.
                If HasProp(&H66700102UI) Then
                    _entryID = EntryIDProp(&H66700102)
                ElseIf HasProp(PR_ENTRYID) Then
                    _entryID = BinaryProp(PR_ENTRYID)
                Else
                    _entryID = PropExplicit(PR_ENTRYID)?.AsEntryID
                End If
                Return _entryID
            End Get
        End Property

        Public ReadOnly Property Access As PR_ACCESS
            Get
                ' Int32Prop returns 0 for an absent tag, so these three flags properties read as
                ' no bits set when the store lacks the value.
                Return CType(Int32Prop(&HFF40003), PR_ACCESS)
            End Get
        End Property

        Public ReadOnly Property AccessLevel As PR_ACCESS_LEVEL
            Get
                Return CType(Int32Prop(&HFF70003), PR_ACCESS_LEVEL)
            End Get
        End Property

        Public ReadOnly Property Rights As FolderRights
            Get
                Return CType(Int32Prop(&H66390003), FolderRights)
            End Get
        End Property

        Public ReadOnly Property CanModify As Boolean
            Get
                ' True only when every ReadWrite bit is set in AccessLevel.
                Return (AccessLevel And Flags.PR_ACCESS_LEVEL.ReadWrite) = Flags.PR_ACCESS_LEVEL.ReadWrite
            End Get
        End Property

        ''' <summary>
        ''' Not ready for release yet
        ''' </summary>
        Public ReadOnly Property DocFileStream(propTag As Tags, props As IMAPIProp) As MapiDocFileStream
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                ' Each read opens a new stream with create and modify access. The caller owns and
                ' disposes it.
                Return New MapiDocFileStream(props, propTag, STGM.Create Or STGM.Write Or STGM.ReadWrite, MAPI_CREATE Or MAPI_MODIFY)
            End Get
        End Property

        Public ReadOnly Property DocFileStream(propTag As Tags, props As IAttach) As MapiDocFileStream
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                Return New MapiDocFileStream(props, propTag, STGM.Create Or STGM.Write Or STGM.ReadWrite, MAPI_CREATE Or MAPI_MODIFY)
            End Get
        End Property

        ''' <summary>
        ''' Read-only access opens the existing value. Write access adds MAPI_CREATE only when
        ''' HasProp, counting error values as present, does not find the tag, so a property whose
        ''' value came back as an error is opened without create.
        ''' </summary>
        Public ReadOnly Property PropStream(propTag As Tags, [ReadOnly] As Boolean) As MapiStream
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                If [ReadOnly] = True Then
                    Return New MapiStream(_mapiProp, propTag, STGM.Read, 0, True)
                Else
                    If HasProp(propTag, True) Then
                        Return New MapiStream(_mapiProp, propTag, STGM.Write, MAPI_MODIFY, True)
                    Else
                        Return New MapiStream(_mapiProp, propTag, STGM.Write, MAPI_MODIFY Or MAPI_CREATE, True)
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' A shared routine for retrieving multiple props at once
        ''' </summary>
        ''' <param name="props">The properties to retrieve</param>
        Public Function GetMultipleProps(props As IEnumerable(Of Tags)) As List(Of PropValue)
            _mapiProp?.UpdateLastUseOfInterface()
            Dim ret As New List(Of PropValue)
            ' Nothing gives an empty list. The tags are refreshed in one call, then each one
            ' contributes the first cached value with the same ID, whatever its type.
            If props Is Nothing Then Return ret
            RefreshProps(props)
            For Each tag In props
                If HasPropID(tag) Then ret.Add(Me(tag))
            Next
            Return ret
        End Function

        ''' <summary>
        ''' Sets one or more mapi props at once
        ''' </summary>
        Public Sub SetMultipleProps(ParamArray props() As PropValue)
            _mapiProp?.UpdateLastUseOfInterface()
            ' The cast makes the call go to the IEnumerable overload rather than back into this
            ' one.
            SetMultipleProps(CType(props, IEnumerable(Of PropValue)))
        End Sub

        ''' <summary>
        ''' Sets one or more mapi props at once
        ''' </summary>
        Public Sub SetMultipleProps(props As IEnumerable(Of PropValue))
            ' Writes straight to the interface and commits, bypassing dirty tracking. The full
            ' refresh at the end reloads the cache from the store, which discards any unsaved
            ' edits made through the Prop setters.
            _mapiProp?.UpdateLastUseOfInterface()
            Dim laterAdd As New List(Of PropValue)

            'Handle large props (> 8192 bytes) and PT_BINARY
            Dim hr As HResult
            Dim objectID As EntryID = EntryIDProp(&HFFB0102)

            ' Values over 8192 bytes are set aside to be streamed later. The rest, except
            ' object-typed values, go in one SetProps call. An object-typed value of 8192 bytes or
            ' less is not written at all.
            laterAdd.AddRange(props.Where(Function(__) __.Size > 8192))
            Dim propArr = props.Where(Function(__) __.Size <= 8192 AndAlso __.PropTag.CoreType <> PROP_TYPE.PT_OBJECT).ToArray
            Dim problems() As Problem
            hr = _mapiProp.SetProps(problems, propArr)
            If hr.Success = False Then
                ' When a Message fails a multi-property SetProps, it is reopened from its store by
                ' entry ID with flags &H11. Each property is then set and saved on its own, and
                ' the first failure throws with that message's last error. The local _mapiProp
                ' here is the store interface and hides the field.
                If TypeOf Me Is Message AndAlso propArr.Length > 1 Then
                    ' need to loop and do it by prop
                    Dim _store As Store = CType(Me, Message).Store
                    Dim _entryID As EntryID = CType(Me, Message).EntryID
                    Dim _mapiProp As IMsgStore = _store.IMsgStore
                    Dim _entryIDToOpen As EntryID = _entryID
                    Dim iid As Nullable(Of Guid) = Nothing
                    Dim _uFlags As StoreOpenEntryFlags = CType(&H11, StoreOpenEntryFlags)
                    Dim _sTypeObtained As PR_OBJECT_TYPE = 0
                    Dim _sObjectObtained As IMessage
                    hr = _mapiProp.OpenEntry(_entryIDToOpen, iid, _uFlags, _sTypeObtained, _sObjectObtained)
                    If hr.Success Then
                        Using _IMessage = _sObjectObtained
                            For Each forPropItem In propArr
                                hr = _IMessage.SetProps(problems, {forPropItem})
                                If hr.Success Then
                                    hr = _IMessage.SaveChanges(SaveChangesFlags.KeepOpenReadWrite Or SaveChangesFlags.ForceSave)
                                    If Not hr.Success Then
                                        Debug.WriteLine(CType(hr(AddressOf _IMessage.GETLASTERROR), Exception).ToString)
                                        Throw hr(AddressOf _IMessage.GETLASTERROR)
                                    End If
                                Else
                                    ' Throw
                                    Debug.WriteLine(CType(hr(AddressOf _IMessage.GETLASTERROR), Exception).ToString)
                                    Throw hr(AddressOf _IMessage.GETLASTERROR)
                                End If
                            Next
                        End Using
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    Else
                        Throw hr(Nothing)
                    End If
                Else
                    ' throw
                    Debug.WriteLine(CType(hr(AddressOf _mapiProp.GETLASTERROR), Exception).ToString)
                    ' Other failures throw without last-error details.
                    Throw hr(Nothing)
                End If
            End If


            ' Each large value gets its own write stream. Unicode text is written as UTF-16 bytes,
            ' ANSI text with Encoding.Default, and binary as raw bytes. For any other type the
            ' stream is opened and flushed, but nothing is written.
            For Each laterProp In laterAdd
                Using stream = PropStream(laterProp.PropTag, False)
                    Select Case laterProp.PropTag.Type
                        Case PROP_TYPE.PT_UNICODE
                            Dim temp() As Byte = Encoding.Unicode.GetBytes(laterProp.String)
                            stream.Write(temp, 0, temp.Length)
                        Case PROP_TYPE.PT_STRING8
                            Dim temp() As Byte = Encoding.Default.GetBytes(laterProp.String)
                            stream.Write(temp, 0, temp.Length)
                        Case PROP_TYPE.PT_BINARY
                            stream.Write(laterProp.Bytes, 0, laterProp.Size)
                    End Select
                    stream.Flush()
                End Using
            Next

            ' A folder is never committed here. Every other object type is saved with
            ' KeepOpenReadWrite and ForceSave.
            If Not Me.EntryID.EntryIDType = EntryIDTypes.ExchangeFolder Then
                hr = _mapiProp.SaveChanges(SaveChangesFlags.KeepOpenReadWrite Or SaveChangesFlags.ForceSave)
                If hr.Success = False Then
                    ' When that save fails on a Message, the same reopen-and-save-one-by-one path
                    ' runs. It rewrites the small values, then calls SetMultipleProps again for
                    ' each large value so that each one gets its own save.
                    If TypeOf Me Is Message AndAlso props.Count > 1 Then
                        ' need to loop and do it by prop
                        Dim _store As Store = CType(Me, Message).Store
                        Dim _entryID As EntryID = CType(Me, Message).EntryID
                        Dim _mapiProp As IMsgStore = _store.IMsgStore
                        Dim _entryIDToOpen As EntryID = _entryID
                        Dim iid As Nullable(Of Guid) = Nothing
                        Dim _uFlags As StoreOpenEntryFlags = CType(&H11, StoreOpenEntryFlags)
                        Dim _sTypeObtained As PR_OBJECT_TYPE = 0
                        Dim _sObjectObtained As IMessage
                        hr = _mapiProp.OpenEntry(_entryIDToOpen, iid, _uFlags, _sTypeObtained, _sObjectObtained)
                        If hr.Success Then
                            Using _IMessage = _sObjectObtained
                                If propArr.Length Then
                                    For Each forPropItem In propArr
                                        hr = _IMessage.SetProps(problems, {forPropItem})
                                        If hr.Success Then
                                            hr = _IMessage.SaveChanges(SaveChangesFlags.KeepOpenReadWrite Or SaveChangesFlags.ForceSave)
                                            If Not hr.Success Then
                                                Debug.WriteLine(CType(hr(AddressOf _IMessage.GETLASTERROR), Exception).ToString)
                                                Throw hr(AddressOf _IMessage.GETLASTERROR)
                                            End If
                                        Else
                                            ' Throw
                                            Debug.WriteLine(CType(hr(AddressOf _IMessage.GETLASTERROR), Exception).ToString)
                                            Throw hr(AddressOf _IMessage.GETLASTERROR)
                                        End If
                                    Next
                                End If
                                If laterAdd.Count Then
                                    For Each laterProp In laterAdd
                                        Me.SetMultipleProps(laterProp)
                                    Next
                                End If
                            End Using
                            GC.Collect()
                        End If
                    Else
                        'throw
                        Debug.WriteLine(CType(hr(AddressOf _mapiProp.GETLASTERROR), Exception).ToString)
                        Throw hr(AddressOf _mapiProp.GETLASTERROR)
                    End If
                End If
            End If

            ' Calls the derived full RefreshProps, so the cache shows what the store now holds.
            RefreshProps()
        End Sub

        ''' <summary>
        ''' Guesses the encoding of a byte array. x counts the spots where a zero byte is followed
        ''' by &amp;H20, and y counts the nonzero bytes at odd positions before the last byte. With
        ''' no such zero-&amp;H20 pair, y = 0 means UTF-16 and y &gt; 0 means Encoding.Default;
        ''' otherwise UTF-16 is used. For example, 41 00 42 00 gives y = 0 and decodes as "AB" in
        ''' UTF-16, while 41 42 43 gives y = 1 and decodes as "ABC" with Encoding.Default.
        ''' </summary>
        Private Shared Function GetStringFromBytes(bytes() As Byte) As String
            Dim x As Integer = 0       ' ascii count
            Dim y As Integer = 0       ' unicode count
            For i = 0 To bytes.Length - 2
                If bytes(i) = &H0 AndAlso bytes(i + 1) = &H20 Then x += 1
                If (i Mod 2) = 1 AndAlso bytes(i) <> &H0 Then y += 1
            Next
            If x = 0 Then
                If y = 0 Then
                    Return Encoding.Unicode.GetString(bytes)
                Else
                    Return Encoding.Default.GetString(bytes)
                End If
            End If
            Return Encoding.Unicode.GetString(bytes)
        End Function

        ''' <summary>
        ''' Looks up a value and coerces it. A cached non-error value goes to ReturnValue. A cached
        ''' error other than &amp;H8007000E goes to ErrorValue and returns False. &amp;H8007000E
        ''' leads to NonLargeExceptions, which reads the value again, one property at a time or
        ''' through a stream. A tag that is not cached goes to NotLoaded, which looks for the same
        ''' ID under any type and reports the tag it used through newTag.
        ''' </summary>
        Public Function TryGetValue(propTag As PropTag, ByRef value As Object, Optional Coercion As CoercionOptions = CoercionOptions.None, Optional ByRef newTag As PropTag = Nothing) As Boolean

            _mapiProp?.UpdateLastUseOfInterface()
            Dim hr As HResult

            ' Bit flags that record which alternate types have been tried. currentPropTag is
            ' seeded from the requested type: 1 for binary, 2 for ANSI, 4 for Unicode, and 0 for
            ' any other type. A value of 7 means every retry is used up.
            Dim checkAnsi As Integer = 1
            Dim checkUnicode As Integer = 2
            Dim propAny As Integer = 4

            Dim currentPropTag = 0
            Select Case propTag.Type
                Case PROP_TYPE.PT_BINARY
                    currentPropTag = 1
                Case PROP_TYPE.PT_STRING8
                    currentPropTag = 2
                Case PROP_TYPE.PT_UNICODE
                    currentPropTag = 4
            End Select

            Dim unsignedIntegers As Boolean = (Coercion And CoercionOptions.ReturnUnsignedIntegers) = CoercionOptions.ReturnUnsignedIntegers
            ' pt keeps the requested tag. NotLoaded compares against it so that its ID search runs
            ' only on the first pass, before any type change.
            Dim pt As PropTag = propTag
            newTag = propTag
            If Not (_props.ContainsKey(propTag) AndAlso _props(propTag) IsNot Nothing) Then GoTo NotLoaded
            If Not _props(propTag).IsError Then GoTo ReturnValue
            If CInt(_props(propTag).MapiError) <> &H8007000E Then GoTo ErrorValue

NonLargeExceptions:
            Dim ptrProp As Byte()
            Dim sPV As PropValue
            ' Compressed RTF is decompressed instead of returned raw. The stream is wrapped with
            ' WrapCompressedRTFStream, using bit &H8000 of the store support mask as the flag. It
            ' is read in 4096-byte chunks for as long as each read fills the buffer, and the last
            ' partial chunk is appended. For example, 10000 bytes arrive as 4096, 4096 and 1808.
            ' The result is cached and returned. If the wrap fails, the code falls through to
            ' HrGetOneProp.
            If propTag = PR_RTF_COMPRESSED Then
                Dim flags2 As WrapCompressedRTFFlags = 0
                flags2 = CType(StoreSupportMask And &H8000, WrapCompressedRTFFlags)

                Using compressedRtf = PropStream(PR_RTF_COMPRESSED, True)
                    Dim ptrAlternate As IStream
                    hr = WrapCompressedRTFStream(compressedRtf, flags2, ptrAlternate)
                    If hr.Success Then
                        Using ptrAlternate
                            Dim resList As New List(Of Byte)(CInt(compressedRtf.Length * 4))
                            ptrProp = New Byte(4096 - 1) {}
                            Dim retSize = 0
                            hr = ptrAlternate.Read(ptrProp, ptrProp.Length, retSize)
                            While retSize = ptrProp.Length
                                resList.AddRange(ptrProp)
                                hr = ptrAlternate.Read(ptrProp, ptrProp.Length, retSize)
                            End While
                            If retSize Then resList.AddRange(ptrProp.Take(retSize).ToArray)

                            _propTags.Add(propTag)
                            _props(propTag) = New PropValue(propTag, resList.ToArray)
                            value = resList.ToArray
                            Return True
                        End Using
                    End If
                End Using
            End If

            ' On success the value is cached under the asked-for tag, then coerced. Binary can be
            ' returned as text through GetStringFromBytes. Either string type can be returned as
            ' Encoding.Default bytes. Otherwise the value comes back as stored, unsigned if
            ' requested.
            hr = HrGetOneProp(_mapiProp, propTag, sPV)
            If hr.Success Then
                _propTags.Add(propTag)
                _props(propTag) = New PropValue(propTag, sPV.Bytes)
                If sPV.PropTag.Type = PROP_TYPE.PT_BINARY AndAlso (Coercion And CoercionOptions.ReturnBinaryAsString) = CoercionOptions.ReturnBinaryAsString Then
                    value = GetStringFromBytes(sPV.Bytes)
                ElseIf (sPV.PropTag.Type = PROP_TYPE.PT_STRING8 OrElse sPV.PropTag.Type = PROP_TYPE.PT_UNICODE) AndAlso (Coercion And CoercionOptions.ReturnStringAsBinary) = CoercionOptions.ReturnStringAsBinary Then
                    value = Encoding.Default.GetBytes(sPV.Value(False))
                Else
                    value = sPV.Value(unsignedIntegers)
                End If

                Return True
            End If

            ' When even a single-property read hits &H8007000E, the value is read through a
            ' read-only stream. Coercion below 2 means None or only the unsigned flag, so binary
            ' is returned raw. A Unicode value with ReturnStringAsBinary still comes back as a
            ' string. Exceptions are swallowed, and the method returns False.
            If CInt(hr.MapiError) = &H8007000E Then
                Try
                    Dim ptrStream As MapiStream
                    ptrStream = PropStream(propTag, True)
                    Using ptrStream

                        If propTag.Type = PROP_TYPE.PT_BINARY AndAlso Coercion < CoercionOptions.ReturnBinaryAsString Then
                            Dim bReader1 As New IO.BinaryReader(ptrStream)
                            value = bReader1.ReadBytes(CInt(ptrStream.Length))
                            Return True
                        ElseIf propTag.Type = PROP_TYPE.PT_BINARY AndAlso (Coercion And CoercionOptions.ReturnBinaryAsString) = CoercionOptions.ReturnBinaryAsString Then
                            Dim bReader1 As New IO.BinaryReader(ptrStream)
                            value = bReader1.ReadBytes(CInt(ptrStream.Length))
                            value = GetStringFromBytes(CType(value, Byte()))
                            Return True
                        ElseIf propTag.Type = PROP_TYPE.PT_STRING8 AndAlso (Coercion And CoercionOptions.ReturnStringAsBinary) = CoercionOptions.ReturnStringAsBinary Then
                            Dim bReader1 As New IO.StreamReader(ptrStream, Encoding.Default)
                            value = Encoding.Default.GetBytes(bReader1.ReadToEnd)
                            Return True
                        ElseIf propTag.Type = PROP_TYPE.PT_STRING8 Then
                            Dim bReader1 As New IO.StreamReader(ptrStream, Encoding.Default)
                            value = bReader1.ReadToEnd
                            Return True
                        ElseIf propTag.Type = PROP_TYPE.PT_UNICODE Then
                            Dim bReader1 As New IO.StreamReader(ptrStream, Encoding.Unicode)
                            value = bReader1.ReadToEnd
                            Return True
                        End If
                    End Using

                Catch ex As MapiException When ex.Error = MapiError.NOT_FOUND
                Catch ex As Exception
                End Try
            ElseIf hr.MapiError = MapiError.NOT_FOUND Then
                ' On NOT_FOUND, other string types are tried in turn. Starting from binary (1), it
                ' tries ANSI, making the flags 3, then Unicode, making them 7. Starting from ANSI
                ' (2), it tries Unicode twice: 3, then 7. Starting from Unicode (4), it tries ANSI
                ' (6), then Unicode (7). Starting from any other type (0), it tries ANSI, then
                ' Unicode twice. At 7 it stops and returns False.
                If Not (currentPropTag = 7) Then
                    If (currentPropTag And checkUnicode) = 0 Then
                        propTag.Type = PROP_TYPE.PT_STRING8
                        currentPropTag = currentPropTag Or checkUnicode
                        GoTo NonLargeExceptions
                    ElseIf (currentPropTag And checkAnsi) = 0 Then
                        propTag.Type = PROP_TYPE.PT_UNICODE
                        currentPropTag = currentPropTag Or checkAnsi
                        GoTo NonLargeExceptions
                    ElseIf (currentPropTag And propAny) = 0 Then
                        propTag.Type = PROP_TYPE.PT_UNICODE
                        currentPropTag = currentPropTag Or propAny
                        GoTo NonLargeExceptions
                    End If
                End If
            End If
            Return False

ErrorValue:
            ' The error's value is handed back so the caller can inspect it, but the result is
            ' False.
            value = Prop(propTag).Value(unsignedIntegers)
            Return False

ReturnValue:
            ' Reached from NotLoaded, the chosen key may map to Nothing. In that case the other
            ' string type of the same ID is tried, and when that is empty too, value is Nothing
            ' and the result is still True.
            Dim cachedProp As PropValue = _props(propTag)
            If cachedProp Is Nothing Then
                If propTag.Type = PROP_TYPE.PT_STRING8 Then
                    propTag.ChangeType(PROP_TYPE.PT_UNICODE)
                    _props.TryGetValue(propTag, cachedProp)
                ElseIf propTag.Type = PROP_TYPE.PT_UNICODE Then
                    propTag.ChangeType(PROP_TYPE.PT_STRING8)
                    _props.TryGetValue(propTag, cachedProp)
                End If
                If cachedProp Is Nothing Then
                    value = Nothing
                    Return True
                End If
            End If
            ' Compressed RTF found in the cache is still decompressed straight from the store's
            ' stream, the same way as in NonLargeExceptions, and the cache entry is replaced with
            ' the decompressed bytes.
            If propTag = PR_RTF_COMPRESSED Then
                Dim flags2 As WrapCompressedRTFFlags = 0
                flags2 = CType(StoreSupportMask And &H8000, WrapCompressedRTFFlags)

                Using compressedRtf = PropStream(PR_RTF_COMPRESSED, True)
                    Dim ptrAlternate As IStream
                    hr = WrapCompressedRTFStream(compressedRtf, flags2, ptrAlternate)
                    If hr.Success Then
                        Using ptrAlternate
                            Dim resList As New List(Of Byte)(CInt(compressedRtf.Length * 4))
                            ptrProp = New Byte(4096 - 1) {}
                            Dim retSize = 0
                            hr = ptrAlternate.Read(ptrProp, ptrProp.Length, retSize)
                            While retSize = ptrProp.Length
                                resList.AddRange(ptrProp)
                                hr = ptrAlternate.Read(ptrProp, ptrProp.Length, retSize)
                            End While
                            If retSize Then resList.AddRange(ptrProp.Take(retSize).ToArray)

                            _propTags.Add(propTag)
                            _props(propTag) = New PropValue(propTag, resList.ToArray)
                            value = resList.ToArray
                            Return True
                        End Using
                    End If
                End Using
            End If
            If cachedProp.PropTag.Type = PROP_TYPE.PT_BINARY AndAlso (Coercion And CoercionOptions.ReturnBinaryAsString) = CoercionOptions.ReturnBinaryAsString Then
                value = GetStringFromBytes(cachedProp.Bytes)
            ElseIf (cachedProp.PropTag.Type = PROP_TYPE.PT_STRING8 OrElse cachedProp.PropTag.Type = PROP_TYPE.PT_UNICODE) AndAlso (Coercion And CoercionOptions.ReturnStringAsBinary) = CoercionOptions.ReturnStringAsBinary Then
                value = Encoding.Default.GetBytes(cachedProp.Value(False))
            Else
                value = cachedProp.Value(unsignedIntegers)
            End If
            Return True

' Runs only while the tag is unchanged from the request. HasPropID refreshes the ID once, and then
' the first cached key with that ID is used and reported through newTag.
NotLoaded:
            If propTag = pt AndAlso HasPropID(propTag) Then
                propTag = _props.Keys.FirstOrDefault(Function(__) __.ID = propTag.ID)
                newTag = propTag
                ' best guess at what the client wants back
                If pt.Type = PROP_TYPE.PT_UNICODE AndAlso propTag.Type = PROP_TYPE.PT_BINARY Then
                    ' want unicode, have binary
                    Coercion = Coercion Or CoercionOptions.ReturnBinaryAsString
                ElseIf pt.Type = PROP_TYPE.PT_STRING8 AndAlso propTag.Type = PROP_TYPE.PT_BINARY Then
                    ' want string8, have binary
                    Coercion = Coercion Or CoercionOptions.ReturnBinaryAsString
                ElseIf pt.Type = PROP_TYPE.PT_BINARY And (propTag.Type = PROP_TYPE.PT_STRING8 OrElse propTag.Type = PROP_TYPE.PT_UNICODE) Then
                    ' want binary, have string
                    Coercion = Coercion Or CoercionOptions.ReturnStringAsBinary
                End If
                ' Here any cached error, not only &H8007000E, leads to a fresh read in
                ' NonLargeExceptions.
                If _props(propTag) IsNot Nothing AndAlso _props(propTag).IsError Then GoTo NonLargeExceptions
                GoTo ReturnValue
            End If

            ' Reached when nothing with this ID exists; value is left as passed in.
            Return False
        End Function

        ''' <summary>
        ''' Shared routine to refresh/retrieve individual PropTags
        ''' </summary>
        ''' <param name="propTag">The PropID you wish to retrieve</param>
        Public ReadOnly Property PropExplicit(propTag As PropTag) As PropValue
            Get
                ' Always goes to the store, skipping the cache check, so it needs an interface.
                If _mapiProp Is Nothing Then Throw New InvalidOperationException("PropExplicit cannot be used when the IMapiProp instance is null.")
                _mapiProp.UpdateLastUseOfInterface()
                Dim ret() As PropValue
                Dim hr = _mapiProp.GetProps({propTag.Prop}, &H80000000, ret)
                ' The tag is added to the tag set even when the read fails, without taking
                ' _propTagsLocker.
                _propTags.Add(propTag.Prop)
                If hr.Success Then
                    ' The cache is written directly rather than through the Prop setter, so
                    ' fetched values are never marked dirty. On failure the cache holds an error
                    ' PropValue built from the HResult, so later HasProp calls see an error rather
                    ' than a miss.
                    _props(propTag) = (ret.FirstOrDefault)
                    Return ret.FirstOrDefault
                ElseIf CInt(hr.MapiError) = &H8007000E Then
                    _props(propTag) = New PropValue(propTag.Prop, hr)
                    Return _props(propTag)
                Else
                    _props(propTag) = New PropValue(propTag, hr)
                    Return _props(propTag)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets a property TAG in memory
        ''' </summary>
        ''' <param name="propTag">The PropTag (Prop ID + Prop Type) you wish to retrieve or set</param>
        Public Property Prop(propTag As PropTag) As PropValue
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                ' A missing tag, or one holding an error value, is fetched again with PropExplicit
                ' on every read while an interface exists. Without an interface, an error value is
                ' returned from the cache as it is.
                If Not HasProp(CType(propTag, Tags)) AndAlso Me._mapiProp IsNot Nothing Then
                    Return PropExplicit(propTag)
                ElseIf HasProp(propTag.Prop, True) Then
                    Return _props(propTag)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As PropValue)
                _mapiProp?.UpdateLastUseOfInterface()
                ' The tag set gets the value's own tag, while the cache key is the tag passed in.
                ' The two differ if a caller stores a value under another tag.
                SyncLock _propTagsLocker
                    _propTags.Add(value.PropTag.Prop)
                End SyncLock
                _props(propTag) = value
                ' Edits made while Initializing is True are stored but not marked dirty, so
                ' SaveChangesInternal will not write them.
                If Initializing = False Then
                    SyncLock _dirtyPropsLocker
                        _dirtyProps.Add(propTag)
                    End SyncLock
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a property ID in memory
        ''' </summary>
        ''' <param name="propTag">The PropID (Prop ID only without the Prop Type) you wish to retrieve or set</param>
        Public Property Prop(propTag As Tags) As PropValue
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                ' Same lookup as the PropTag overload, but for a Tags key.
                If Not HasProp(propTag) AndAlso Me._mapiProp IsNot Nothing Then
                    Return PropExplicit(propTag)
                ElseIf HasProp(propTag, True) Then
                    Return _props(propTag)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As PropValue)
                _mapiProp?.UpdateLastUseOfInterface()
                SyncLock _propTagsLocker
                    _propTags.Add(value.PropTag.Prop)
                End SyncLock
                ' Same store-and-mark-dirty rule as the PropTag setter.
                _props(propTag) = value
                If Initializing = False Then
                    SyncLock _dirtyPropsLocker
                        _dirtyProps.Add(propTag)
                    End SyncLock
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns a list of strings from a PT_MV_STRING8 (ANSI) prop
        ''' </summary>
        ''' <param name="tag">The Prop TAG you want to retrieve.  If given a PT_UNICODE property ID, it will convert this to the ANSI property ID for you (will always return an empty array($null))</param>
        Public ReadOnly Property AnsiArrayProp(tag As MV_Ansi) As String()
            Get
                ' MAPI's Unicode and ANSI type codes are adjacent (&H1F and &H1E), so subtracting
                ' one moves a multi-valued Unicode tag to its ANSI form.
                If CType(tag, PropTag).CoreType = PROP_TYPE.PT_UNICODE Then tag = tag - 1
                _mapiProp?.UpdateLastUseOfInterface()
                If Not HasProp(tag) Then
                    If _mapiProp IsNot Nothing Then RefreshProps(tag)
                End If
                Dim ret As String()
                ' The value is taken by ID through PropByID, so a value cached under the Unicode
                ' type is returned when no ANSI value exists. An absent ID gives Nothing.
                If HasPropID(tag) Then
                    ret = PropByID(CType(tag, PropTag)).StringArray
                Else
                    Return Nothing
                End If
                Return ret
            End Get
        End Property

        ''' <summary>
        ''' Returns a list of strings from a PT_MV_UNICODE (UNICODE) prop
        ''' </summary>
        ''' <param name="tag">The Prop TAG you want to retrieve.  If given a PT_STRING8 property ID, it will convert this to the UNICODE property ID for you (will always return an empty array($null))</param>
        Public ReadOnly Property StringArrayProp(tag As MV_Uni) As String()
            Get
                ' Adding one moves a multi-valued ANSI tag to its Unicode form.
                If CType(tag, PropTag).CoreType = PROP_TYPE.PT_STRING8 Then tag = tag + 1
                _mapiProp?.UpdateLastUseOfInterface()
                If Not HasProp(tag) Then
                    If _mapiProp IsNot Nothing Then RefreshProps(tag)
                End If
                Dim ret As String()
                If HasPropID(tag) Then
                    ret = PropByID(CType(tag, PropTag)).StringArray
                Else
                    Return Nothing
                End If
                Return ret
            End Get
        End Property

        ''' <summary>
        ''' shared function for retrieving text properties
        ''' </summary>
        Public ReadOnly Property TextProp(stringTag As TagTypes.Strings) As String
            Get
                _mapiProp?.UpdateLastUseOfInterface()

                ' Only single-valued ANSI and Unicode tags are accepted, and any other type throws
                ' ArgumentException. The tag is normalised to ANSI, so the Unicode form is
                ' stringTag + 1. For example, &H1234001F and &H1234001E both read &H1234001F
                ' first.
                Dim pt As PropTag = stringTag
                Dim returnedString As String
                If Not pt.Type = PROP_TYPE.PT_UNICODE AndAlso Not pt.Type = PROP_TYPE.PT_STRING8 Then Throw New ArgumentException($"The mapi prop tag provided is not a string type [stringTag=0x{(CUInt(stringTag)).ToString("X8")}]", "stringTag")

                If pt.Type = PROP_TYPE.PT_UNICODE Then stringTag = stringTag - 1
                returnedString = StringProp(stringTag + 1)

                ' Falls back to the ANSI value when the Unicode value is Nothing or empty. If both
                ' are absent, the result is an empty string rather than Nothing.
                If String.IsNullOrEmpty(returnedString) Then
                    returnedString = AnsiProp(stringTag)
                End If

                If returnedString Is Nothing Then Return ""
                Return returnedString
            End Get
        End Property

        ''' <summary>
        ''' shared function for returning ansi properties
        ''' </summary>
        Public Property AnsiProp(stringTag As TagTypes.Strings) As String
            Get
                ' Reads use the ANSI form of the tag, but the value is taken by ID, so a cached
                ' Unicode value is returned if that is what exists. An absent ID gives an empty
                ' string.
                If CType(stringTag, PropTag).Type = PROP_TYPE.PT_UNICODE Then stringTag = stringTag - 1
                _mapiProp?.UpdateLastUseOfInterface()

                If Not HasProp(stringTag) AndAlso _mapiProp IsNot Nothing Then RefreshProps(stringTag)

                If HasPropID(stringTag) Then
                    Return PropByID(CType(stringTag, PropTag)).String
                Else
                    Return ""
                End If
            End Get
            Set(value As String)
                ' The value is always stored under the ANSI tag, and the tag is marked dirty.
                If CType(stringTag, PropTag).Type = PROP_TYPE.PT_UNICODE Then stringTag = stringTag - 1
                Prop(CType(stringTag, Tags)) = PropValue.Factory(stringTag, value)
            End Set
        End Property

        ''' <summary>
        ''' Shared function for returning unicode properties
        ''' </summary>
        Public Property StringProp(stringTag As UniStrings) As String
            Get
                ' Unlike AnsiProp, this requires an exact Unicode tag match and returns Nothing,
                ' not an empty string, when the value is absent or an error.
                If CType(stringTag, PropTag).Type = PROP_TYPE.PT_STRING8 Then stringTag = stringTag + 1
                _mapiProp?.UpdateLastUseOfInterface()
                If Not HasProp(stringTag) AndAlso _mapiProp IsNot Nothing Then RefreshProps(stringTag)

                If HasProp(stringTag) Then
                    Return _props(stringTag).String
                End If
            End Get
            Set(value As String)
                ' The value is always stored under the Unicode tag.
                If CType(stringTag, PropTag).Type = PROP_TYPE.PT_STRING8 Then stringTag = stringTag + 1
                Prop(CType(stringTag, Tags)) = PropValue.Factory(stringTag, value)
            End Set
        End Property

        ''' <summary>
        ''' Retrieves the value of a PT_SYSTIME (FILETIME) property for the specified PropTag
        ''' </summary>
        Public Property DateProp(dateTag As Dates) As DateTime?
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                ' Returns Nothing when the tag is absent or holds an error.
                If Not HasProp(dateTag) AndAlso _mapiProp IsNot Nothing Then RefreshProps(dateTag)
                If HasProp(dateTag) Then
                    Return _props(dateTag).SysTime
                End If
            End Get
            Set(value As DateTime?)
                ' A Nothing date is passed on to PropValue.Factory as is.
                Prop(CType(dateTag, Tags)) = PropValue.Factory(dateTag, value)
            End Set
        End Property

        ''' <summary>
        ''' Shared routine to set and get int32 properties.  You must know the PT_TYPE of the prop you are requesting.  If the property is not returning as expected, try the Uint32Prop routine.
        ''' </summary>
        Public Property Int32Prop(int32Tag As Ints) As Integer
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                ' Unlike most getters, this calls RefreshProps without checking for an interface,
                ' so the derived refresh runs even for a cache-only object. An absent value reads
                ' as 0.
                If Not HasProp(int32Tag) Then
                    RefreshProps(int32Tag)
                End If
                If HasProp(int32Tag) Then
                    Return _props(int32Tag).Integer
                End If
            End Get
            Set(value As Integer)
                _mapiProp?.UpdateLastUseOfInterface()
                ' The tag is marked dirty only when the value is new or differs from the cached
                ' one. For example, with 5 cached, setting 5 stays clean and setting 6 becomes
                ' dirty. The cache is written directly, so the tag set is not updated.
                If _props.ContainsKey(int32Tag) = False OrElse _props(int32Tag) Is Nothing OrElse Not _props(int32Tag).Integer = value Then
                    If Initializing = False Then
                        SyncLock _dirtyPropsLocker
                            _dirtyProps.Add(int32Tag)
                        End SyncLock
                    End If
                End If
                _props(int32Tag) = PropValue.Factory(int32Tag, value)
            End Set
        End Property

        ''' <summary>
        ''' Shared routine to set and get unsigned int32 properties.  You must know the PT_TYPE of the prop you are requesting.
        ''' </summary>
        Public Property Uint32Prop(int32Tag As UIntegers) As UInteger
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                ' Same pattern as Int32Prop. An absent value reads as 0.
                If Not HasProp(int32Tag) Then
                    RefreshProps(int32Tag)
                End If
                If HasProp(int32Tag) Then
                    Return _props(int32Tag).UInteger
                End If
            End Get
            Set(value As UInteger)
                _mapiProp?.UpdateLastUseOfInterface()
                ' Dirty only on a changed value, and the cache is written directly.
                If _props.ContainsKey(int32Tag) = False OrElse _props(int32Tag) Is Nothing OrElse Not _props(int32Tag).UInteger = value Then
                    If Initializing = False Then
                        SyncLock _dirtyPropsLocker
                            _dirtyProps.Add(int32Tag)
                        End SyncLock
                    End If
                End If
                _props(int32Tag) = PropValue.Factory(int32Tag, value)
            End Set
        End Property

        ''' <summary>
        ''' shared routine to return binary properties
        ''' </summary>
        Public Property BinaryProp(binaryTag As Binaries) As Byte()
            Get
                ' Refreshes the tag before the special cases below, so they apply only when the
                ' store returned nothing for it.
                If Not HasProp(binaryTag) AndAlso _mapiProp IsNot Nothing Then RefreshProps(binaryTag)

                ' PR_SOURCE_KEY and &H65E10102 are derived from entry IDs when the store gives no
                ' value, and only when this object's EntryID is 24 bytes long.
                If (binaryTag = &H65E10102 OrElse binaryTag = Tags.PR_SOURCE_KEY) AndAlso (Not _props.ContainsKey(binaryTag) OrElse _props(binaryTag) Is Nothing) Then
                    ' handle source key or parent source key explicitly
                    If EntryID.Length = 24 Then
                        If _mapiProp Is Nothing Then
                            ' Without an interface, this needs a cached True at &H6705000B.
                            ' PR_SOURCE_KEY then comes from this object's EntryID, and &H65E10102
                            ' from the entry ID cached at &HE090102.
                            If _props.ContainsKey(&H6705000BUI) AndAlso _props(&H6705000BUI)(False) Then
                                ' handle whether this is a public folder store/folder or a mailbox
                                ' need to do this because of a bug in OL 2010 at least which causes stacks of errors and a significant slow down connecting to public folder stores whose PR_ENTRYID is the the format store_EID folder_EID + 24 bytes of something
                                ' this bug also affects primary mailbox stores connected to an OL profile, but there is a known workaround for this one at least
                                If binaryTag = Tags.PR_SOURCE_KEY Then
                                    Return EntryID.AsSourceKey.ToArray
                                ElseIf binaryTag = &H65E10102 AndAlso _props.ContainsKey(&HE090102UI) Then
                                    Dim inst As EntryID = _props(&HE090102UI).AsEntryID
                                    If inst IsNot Nothing Then
                                        Return inst.AsSourceKey.ToArray
                                    End If
                                End If
                            End If

                        Else
                            If TypeOf Me Is Folder Then
                                Dim oMe = CType(Me, Folder)
                                ' With an interface, a folder or message in a store of type 4, or
                                ' in a cached-mode store, derives these keys. PR_SOURCE_KEY comes
                                ' from its own EntryID, and &H65E10102 from its parent folder's
                                ' EntryID.
                                If oMe.Store.StoreType = CType(4, StoreType) OrElse oMe.Store.IsCachedMode Then
                                    If binaryTag = Tags.PR_SOURCE_KEY Then
                                        Return EntryID.AsSourceKey.ToArray
                                    ElseIf binaryTag = &H65E10102 Then
                                        ' The parent folder opened here is disposed right after
                                        ' its key is read.
                                        Using parent = oMe.GetParentFolder
                                            Return parent.EntryID.AsSourceKey.ToArray
                                        End Using
                                    End If
                                End If
                            ElseIf TypeOf Me Is Message Then
                                Dim oMe = CType(Me, Message)
                                If oMe.Store.StoreType = CType(4, StoreType) OrElse oMe.Store.IsCachedMode Then
                                    If binaryTag = Tags.PR_SOURCE_KEY Then
                                        Return EntryID.AsSourceKey.ToArray
                                    ElseIf binaryTag = &H65E10102 Then
                                        Return CType(oMe.ParentFolderID.AsSourceKey, Byte())
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                _mapiProp?.UpdateLastUseOfInterface()
                ' Falls back to the cached bytes. Nothing is returned when the tag is absent or an
                ' error.
                If HasProp(binaryTag) Then
                    Return _props(binaryTag).Bytes
                End If
            End Get
            Set(value As Byte())
                Prop(CType(binaryTag, Tags)) = PropValue.Factory(binaryTag, value)
            End Set
        End Property

        ''' <summary>
        ''' shared routine for returning boolean properties
        ''' </summary>
        Public Property BooleanProp(booleanTag As Booleans) As Boolean
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                ' An absent or error value reads as False.
                If Not HasProp(booleanTag) AndAlso _mapiProp IsNot Nothing Then RefreshProps(booleanTag)
                If HasProp(booleanTag) Then
                    Return _props(booleanTag).Boolean
                End If
            End Get
            Set(value As Boolean)
                Prop(CType(booleanTag, Tags)) = PropValue.Factory(booleanTag, value)
            End Set
        End Property

        ''' <summary>
        ''' shared routine for returning entry id properties
        ''' </summary>
        Public Property EntryIDProp(entryIDTag As EntryIDs) As EntryID
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                If Not HasProp(entryIDTag) AndAlso _mapiProp IsNot Nothing Then RefreshProps(entryIDTag)
                If HasProp(entryIDTag) Then
                    ' The cached bytes are converted to an EntryID. Nothing is returned when
                    ' absent.
                    Return _props(entryIDTag).Bytes
                End If
            End Get
            Set(value As EntryID)
                Prop(CType(entryIDTag, Tags)) = PropValue.Factory(entryIDTag, value)
            End Set
        End Property

        ''' <summary>
        ''' shared routine to return Int16 (short) properties
        ''' </summary>
        Public Property Int16Prop(int16Tag As Shorts) As Short
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                ' Same pattern as Int32Prop. An absent value reads as 0.
                If Not HasProp(int16Tag) Then
                    RefreshProps(int16Tag)
                End If
                If HasProp(int16Tag) Then
                    Return _props(int16Tag).Short
                End If
            End Get
            Set(value As Short)
                _mapiProp?.UpdateLastUseOfInterface()
                ' Dirty only on a changed value, and the cache is written directly.
                If _props.ContainsKey(int16Tag) = False OrElse _props(int16Tag) Is Nothing OrElse Not _props(int16Tag).Short = value Then
                    If Initializing = False Then
                        SyncLock _dirtyPropsLocker
                            _dirtyProps.Add(int16Tag)
                        End SyncLock
                    End If
                End If
                _props(int16Tag) = PropValue.Factory(int16Tag, value)
            End Set
        End Property

        ''' <summary>
        ''' shared routine for returning Int64 (Large Integer, long) properties
        ''' </summary>
        Public Property Int64Prop(int64Tag As LargeInts) As Long
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                ' Same read pattern, returning 0 when absent.
                If Not HasProp(int64Tag) Then
                    RefreshProps(int64Tag)
                End If
                If HasProp(int64Tag) Then
                    Return _props(int64Tag).Long
                End If
            End Get
            Set(value As Long)
                _mapiProp?.UpdateLastUseOfInterface()
                ' Same change-only dirty rule as the other numeric setters.
                If _props.ContainsKey(int64Tag) = False OrElse _props(int64Tag) Is Nothing OrElse Not _props(int64Tag).Long = value Then
                    If Initializing = False Then
                        SyncLock _dirtyPropsLocker
                            _dirtyProps.Add(int64Tag)
                        End SyncLock
                    End If
                End If
                _props(int64Tag) = PropValue.Factory(int64Tag, value)
            End Set
        End Property

        ''' <summary>
        ''' shared routine for returning unsigned Int64 (Large Integer, long) properties
        ''' </summary>
        Public Property UInt64Prop(int64Tag As LargeInts) As ULong
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                ' Reads the same large-integer tag as Int64Prop, but as unsigned.
                If Not HasProp(int64Tag) Then
                    RefreshProps(int64Tag)
                End If
                If HasProp(int64Tag) Then
                    Return _props(int64Tag).ULong
                End If
            End Get
            Set(value As ULong)
                _mapiProp?.UpdateLastUseOfInterface()
                ' Same change-only dirty rule as the other numeric setters.
                If _props.ContainsKey(int64Tag) = False OrElse _props(int64Tag) Is Nothing OrElse Not _props(int64Tag).ULong = value Then
                    If Initializing = False Then
                        SyncLock _dirtyPropsLocker
                            _dirtyProps.Add(int64Tag)
                        End SyncLock
                    End If
                End If
                _props(int64Tag) = PropValue.Factory(int64Tag, value)
            End Set
        End Property

        ''' <summary>
        ''' gets the raw values back from a PT_MV_BINARY proptag
        ''' </summary>
        Public Property BinaryArrayProp(binArrayTag As MV_Binary) As Byte()()
            Get
                _mapiProp?.UpdateLastUseOfInterface()
                If Not HasProp(binArrayTag) AndAlso _mapiProp IsNot Nothing Then RefreshProps(binArrayTag)
                If HasProp(binArrayTag) Then
                    ' Returns the raw byte arrays of the multi-valued binary property. Nothing is
                    ' returned when absent.
                    Return _props(binArrayTag).BinaryArray
                End If
            End Get
            Set(value As Byte()())
                Prop(CType(binArrayTag, Tags)) = PropValue.Factory(binArrayTag, value)
            End Set
        End Property

#Region "Inherited IEnumerator"

        Public Function GetEnumerator() As IEnumerator(Of PropValue) Implements IEnumerable(Of PropValue).GetEnumerator
            _mapiProp?.UpdateLastUseOfInterface()
            ' ConcurrentDictionary.Values returns a snapshot, so enumeration is not disturbed by
            ' refreshes running at the same time. The snapshot may hold Nothing entries for tags
            ' that are requested but not yet filled.
            Return _props.Values.GetEnumerator
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

#End Region

        ''' <summary>
        ''' The derived class decides how to save. Its RefreshCache argument is False when
        ''' RemoveAllProperties calls it.
        ''' </summary>
        Public MustOverride Sub SaveChanges(Optional RefreshCache As Boolean = False)

        ''' <summary>
        ''' Every RefreshProps call in this class, including those from HasProp, PropByID and the
        ''' typed getters, goes to the derived class's overrides.
        ''' </summary>
        Public MustOverride Sub RefreshProps()

        Public MustOverride Sub RefreshProps(PropsToGet As IEnumerable(Of Tags))

        ''' <summary>
        ''' The derived delete. Unlike DeletePropsInternal, it is the public entry point.
        ''' </summary>
        Public MustOverride Sub DeleteProps(ParamArray PropsToRemove() As Tags)

        Public MustOverride Sub CopyProps(toObject As IMAPIProp, OverwriteExisting As Boolean, ParamArray propsToCopy() As Tags)

    End Class
End Namespace
