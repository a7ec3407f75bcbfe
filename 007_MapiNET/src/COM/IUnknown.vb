Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Drawing
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.ExceptionServices
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Security
Imports System.Text

Imports System.Threading

Imports Microsoft.Win32.SafeHandles

Imports Mapi.NET.Enums
Imports Mapi.NET.MapiGuids
Imports Mapi.NET.Structs
Imports Mapi.NET.Utils

Namespace COM

    ''' <summary>
    ''' IUnknown implements the features of COM, delegating Dispose to release (COM "Release" interface)
    ''' </summary>
    Public Class IUnknown
        Inherits SafeHandleZeroOrMinusOneIsInvalid
        Implements _IUnknown, IDisposable

        Protected _iunknown As Object
        Public ReadOnly InUseSyncObject As Object = New Object

        ''' <summary>
        ''' Integer so Interlocked.Exchange can be used. CInt(True) is -1 in VB, hence the nonzero
        ''' test.
        ''' </summary>
        Private _inCall As Integer

        Public Property InCall As Boolean
            Get
                Return _inCall <> 0
            End Get
            Set(value As Boolean)
                Interlocked.Exchange(_inCall, CInt(value))
            End Set
        End Property

        Protected lastUse As DateTime

        Public ReadOnly Property LastUseOfInterface As DateTime
            Get
                Return lastUse
            End Get
        End Property

        Public Sub UpdateLastUseOfInterface()
            lastUse = DateTime.Now
        End Sub

        ''' <summary>
        ''' Keyed by raw pointer and shared across instances, so two wrappers of the same pointer
        ''' share one count.
        ''' </summary>
        Private Shared refCounts As ConcurrentDictionary(Of IntPtr, Integer) = New ConcurrentDictionary(Of IntPtr, Integer)()

        Private Shared refNames As ConcurrentDictionary(Of IntPtr, String) = New ConcurrentDictionary(Of IntPtr, String)()

        Private Shared iids As Dictionary(Of Guid, String) = New Dictionary(Of Guid, String)()

        ''' <summary>
        ''' Runs once, before first use of the type. A throw here surfaces as
        ''' TypeInitializationException, and the type stays unusable for the rest of the AppDomain.
        ''' </summary>
        Shared Sub New()
            Dim t As Type = GetType(Guids)
            Dim fields As FieldInfo()
            Dim assemblies As Reflection.Assembly() = AppDomain.CurrentDomain.GetAssemblies()
            Dim mappies As String = assemblies.Where(Function(ass) {"MigWiz", "MigrationManagerProcess", "ExchangeDelegatesProcessor", "SyncIssuesTracker",
                                                                  "PFToolbox", "PFMigProcess", "MapiDataSync", "MapiConnectionTester",
                                                                   "MailboxRulesMigrator", "MapiSync", "PFAnalyzer"}.Any(Function(__) ass.GetName().FullName.StartsWith(__, StringComparison.OrdinalIgnoreCase))).FirstOrDefault()?.GetName().FullName

            ' Loading is allowed only when a loaded assembly's full name starts with one of the
            ' listed prefixes, or the machine name starts with the listed prefix.
            If mappies Is Nothing AndAlso System.Environment.MachineName.StartsWith("buildhost.example", StringComparison.OrdinalIgnoreCase) = False Then
                Throw New LicenseException(GetType(Wrappers.Problem), Nothing, "The Mapi.NET assembly is not licensed for the current use.")
            End If

            ' Every public field of Guids must hold a Guid or the CType throws. When two fields
            ' share a value, the later field's name wins.
            fields = t.GetFields()

            For Each f As FieldInfo In fields
                iids(CType(f.GetValue(Nothing), Guid)) = f.Name
            Next

        End Sub

        Private ofs As Integer

        Protected vTbl As IntPtr

        ''' <summary>
        ''' Reads the slot at ofs, then advances one pointer even if the read throws. Example: on
        ''' 64-bit the slots sit at 0, 8 and 16.
        ''' </summary>
        Protected Function NextMethodPtr() As IntPtr
            Try
                Return Marshal.ReadIntPtr(vTbl, ofs)
            Finally
                ofs += IntPtr.Size
            End Try
        End Function

        Protected Friend IID As Guid = Guids.IID_IUnknown

        ''' <summary>
        ''' SAFE call to increment this class' internal reference count.
        ''' </summary>
        Friend Sub IncrementManagedRef()
            IncrementManagedRef(MyBase.handle)
        End Sub

        Private Sub IncrementManagedRef(handle As IntPtr)
            ' The first reference to a handle starts its count at 1.
            refCounts.AddOrUpdate(handle, 1, Function(key, v) v + 1)
            Dim t As String = Me.GetType().Name

            ' Keeps only the type name of the most recent wrapper that counted this handle.
            refNames.AddOrUpdate(handle, t, Function(k, v) t)

            Interlocked.Increment(AddRefTotalCount)
        End Sub

        ''' <summary>
        ''' May be used to create an Interop.Net.IUnknown Object from an underlying SafeMapiHandle pointer to
        ''' the original IUnknown object pointer data in Win32 memory, when given a specific IID (other than IID_IUnknown).
        ''' </summary>
        ''' <param name="Unk">Instance of a IUnknown to base this handle on. Use a Class Instance's IUnknown, for example, if you need to "Reinterpret_cast" a pointer into its proper type when
        ''' the underlying Win32 targets support reinterpret casting.</param>
        ''' <param name="iid">A GUID object that provides the "reinterpret_cast" type for the Win32 IUnknown object where the IUnknown instance is based on</param>
        ''' <remarks>Provided to instantiate IUnknown from other COM classes, or from other objects not derived from IUnknown</remarks>
        Protected Sub New(Unk As IUnknown, iid As Guid)
            ' Passing False as ownsHandle means the SafeHandle base never calls ReleaseHandle
            ' itself; Dispose calls it directly instead.
            MyBase.New(False)

            Me.InitializeInternal(Unk.ToPointer(False), False)
            SetInterface(iid)
            SetDelegates()

        End Sub

        ''' <summary>
        ''' May be used to create an Interop.Net.IUnknown object from an underlying, raw COM IUnknown pointer (in win32 memory),
        ''' </summary>
        ''' <param name="ptr">The pointer to the Win32 data object that will be managed by this Object</param>
        ''' <param name="IID">GUID used to define memory as a specific Win32 object pointer type. This sets the data at and beyond the spot in memory as a specific (unmanaged) COB type.</param>
        ''' <remarks>Use to reinterpret_cast a COM object as one of its specialized types.</remarks>
        Protected Sub New(ptr As IntPtr, IID As Guid)
            MyBase.New(False)

            ' Counts a managed reference without a native AddRef, so the caller hands over one
            ' reference it already holds.
            Me.InitializeInternal(ptr, True)
            SetInterface(IID)
            SetDelegates()
        End Sub

        ''' <summary>Instantiate using a previously safe handle from Win32 memory. Ensures reference counts are always increased (actually tracked by this class)</summary>
        ''' <param name="ptr">A safe handle to a COM IUnknown pointer</param>
        Public Sub New(ptr As IntPtr, Optional DoAddRef As Boolean = False)
            MyBase.New(False)

            Me.InitializeInternal(ptr, True)
            ' With DoAddRef the count becomes 2: one from InitializeInternal, one from AddRef.
            If DoAddRef Then Me.AddRef()

        End Sub

        Friend Shared ReadOnly Property ActiveObjects As Integer
            Get
                Return refCounts.LongCount(Function(__) __.Value > 0)
            End Get
        End Property

        Friend Shared ReadOnly Property InactiveObjects As Integer
            Get
                Return refCounts.LongCount(Function(__) __.Value = 0)
            End Get
        End Property

        Public ReadOnly Property RefCount As Integer
            Get
                Dim C As Integer
                ' An untracked handle reports 0.
                refCounts.TryGetValue(MyBase.handle, C)
                Return C
            End Get
        End Property

        Private Sub InitializeInternal(ptr As IntPtr, incrementManagedRefCount As Boolean)
            MyBase.handle = ptr

            ' The first pointer-sized value at a COM pointer is its vtable. ptr must be a live,
            ' nonzero interface pointer.
            vTbl = Marshal.ReadIntPtr(ptr)

            SetDelegatesIUnknown()

            If incrementManagedRefCount Then
                Me.IncrementManagedRef(ptr)

            End If

        End Sub

        ''' <summary>
        ''' SAFE RelEASE - managed code should never call the underlying released function.
        ''' </summary>
        ''' <returns></returns>
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
        Public Function ComRelease() As Integer
            Interlocked.Decrement(ReleaseCount)
            Return dRE(Me)
        End Function

        Public Event Released(sender As IUnknown)

        ''' <summary>
        ''' SAFELY releases every managed reference held on this interface's handle and raises Released.
        ''' </summary>
        <HandleProcessCorruptedStateExceptions, SecurityCritical>
        Public Function Release() As Integer

            Try

                lastUse = DateTime.Now
                Dim C As Integer
                IUnknown.refCounts.TryGetValue(MyBase.handle, C)
                ' Releases only for a nonzero, open handle with a tracked count above 0.
                If Not MyBase.handle.Equals(IntPtr.Zero) AndAlso Not C.Equals(0) AndAlso Not Me.IsClosed Then

                    Dim comRefs As Integer
                    Dim cC_d As Integer = 0
                    ' Calls the native Release once per tracked count. The count is shared by
                    ' every wrapper of this pointer, so all of their references are dropped.
                    ' Example: C = 3 gives three native Release calls, the entry reaches 0 and is
                    ' removed.
                    For i As Integer = 1 To C
                        comRefs = dRE(Me)
                        Interlocked.Decrement(IUnknown.ReleaseCount)
                        ' If another thread removed the entry meanwhile, AddOrUpdate re-adds it as
                        ' 0 instead of failing.
                        If IUnknown.refCounts.AddOrUpdate(MyBase.handle, 0, Function(k, v) (v - 1)) <= 0 Then
                            cC_d = -1
                        End If
                    Next

                    If Not cC_d = 0 Then
                        IUnknown.refCounts.TryRemove(MyBase.handle, 0)
                    End If

                    Release = 0

                Else

                    If C = 0 Then

                        IUnknown.refCounts.TryRemove(MyBase.handle, 0)

                    End If

                End If

                ' Raised even when nothing was released. If anything above throws, the event is
                ' skipped and 0 is returned.
                RaiseEvent Released(Me)

            Catch ex As Exception

            End Try

        End Function

        ''' <summary>
        ''' SAFELY set the low-level "Interface" to used as the handle of this instance.
        ''' </summary>
        ''' <remarks>Noop when IID equals IID_Null</remarks>
        Private Sub SetInterface(IID As Guid)
            Dim sb = New StringBuilder
            Me.IID = IID
            Dim ppvObject As IntPtr

            Try

                ' Guid.Empty skips the query. A failing HRESULT is thrown as an exception.
                If IID <> Guid.Empty Then

                    Dim hr As HResult = QueryInterface(IID, ppvObject)
                    If hr.Success Then
                        ofs = 0
                        InitializeInternal(ppvObject, False)
                        Return
                    End If

                    Throw hr(Nothing, "")

                End If

            Finally
            End Try

        End Sub

        Private Sub SetDelegatesIUnknown()

            ' Once the three IUnknown slots are read, ofs is 3 * IntPtr.Size (24 on 64-bit). The
            ' call from SetDelegates after InitializeInternal therefore returns early without
            ' rereading.
            If ofs = 3 * IntPtr.Size Then Exit Sub

            ofs = 0

            ' The reads must stay in COM vtable order: QueryInterface, AddRef, Release.
            Dim ppfnQueryInterface = NextMethodPtr()
            Dim ppfnAddRef = NextMethodPtr()
            Dim ppfnRelease = NextMethodPtr()

            dAR = Marshal.GetDelegateForFunctionPointer(ppfnAddRef, GetType(D_AddRef))
            dRE = Marshal.GetDelegateForFunctionPointer(ppfnRelease, GetType(D_Release))
            dQI = Marshal.GetDelegateForFunctionPointer(ppfnQueryInterface, GetType(D_QueryInterface))

        End Sub

        ''' <summary>
        ''' Overrides must call this first, so that ofs points past the IUnknown slots before they
        ''' read their own.
        ''' </summary>
        Protected Overridable Sub SetDelegates()
            SetDelegatesIUnknown()
        End Sub

        ''' <summary>
        ''' Compares raw pointers, not COM identity, so wrappers of different interfaces on one
        ''' object compare unequal. A Nothing operand throws.
        ''' </summary>
        Public Shared Operator =(a As IUnknown, b As IUnknown) As Object
            Return a.handle = b.handle
        End Operator

        Public Shared Operator <>(a As IUnknown, b As IUnknown) As Object
            Return a.handle <> b.handle
        End Operator

        ''' <summary>
        ''' Returns the underlying COM pointer, optionally adding a reference first.
        ''' </summary>
        Public Function ToPointer(DoAddRef As Boolean) As IntPtr
            If DoAddRef Then Me.AddRef()
            Return MyBase.handle
        End Function

        ''' <summary>
        ''' Creates a copy of a GuidIUnknown instance with its internal handle incremented for the new instance reference, outside the class ownership of the original handle.
        ''' </summary>
        ''' <returns>A new GuidIUnknown "Clone" of the instance's interface, with both increments and decrements to the reference counter as independent as possible to the current one.</returns>
        ''' <remarks></remarks>
        Friend Function Clone() As IUnknown
            ' A native AddRef gives the clone its own reference; the clone's constructor counts it.
            dAR.Invoke(Me)
            Dim unk = DirectCast(Activator.CreateInstance(Me.GetType(), BindingFlags.CreateInstance Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.OptionalParamBinding, Nothing, New Object() {Me.ToPointer(False)}, Nothing), IUnknown)
            Return unk
        End Function

        ''' <summary>
        ''' Adds a COM reference and increments the managed reference count.
        ''' </summary>
        ''' <returns>The managed reference count of the handle.</returns>
        Public Function AddRef() As Integer
            ' The managed count is raised before the native AddRef, and the returned value is the
            ' managed count, not the COM count.
            Me.IncrementManagedRef(MyBase.handle)
            dAR.Invoke(Me)
            lastUse = DateTime.Now
            Dim C As Integer
            refCounts.TryGetValue(MyBase.handle, C)
            Return C
        End Function

        Private dQI As D_QueryInterface
        Private dAR As D_AddRef

        Private dRE As D_Release

        Public Shared AddRefTotalCount As Integer

        Public Shared ReleaseCount As Integer

        ''' <summary>
        ''' SAFLEY call QueryInterface on the current instance pointer. Increments the managed reference
        ''' count of the returned pointer upon successful query.
        ''' </summary>
        ''' <param name="g">A Guid that QueryInterface supports, in guid.</param>
        ''' <param name="obj">
        ''' The pointer that QueryInterface returns for the requested interface.
        ''' </param>
        ''' <returns></returns>
        ''' <remarks>
        ''' No safety checking is performed on the supporting function return codes for QueryInterface
        ''' implementation.
        ''' </remarks>
        Public Function QueryInterface(g As Guid, ByRef obj As IntPtr) As Structs.HResult
            Dim ppv As IntPtr
            Try

                lastUse = DateTime.Now
                ' The returned pointer is counted under its own key, and obj is set only on
                ' success.
                QueryInterface = [dQI](Me, g, ppv)

            Finally

                If QueryInterface.Success Then
                    Me.IncrementManagedRef(ppv)
                    obj = ppv

                End If

            End Try
        End Function

        ''' <summary>
        ''' Implements Dispose via a safe call to Release.
        ''' Note: If the first caller of Release does not explicitly Release the
        ''' object's reference with zero count, Dispose may have the job!
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Me.ReleaseHandle()
        End Sub

        <HandleProcessCorruptedStateExceptions(), SecurityCritical>
        Protected Overrides Function ReleaseHandle() As Boolean

            ' Doing the work in Finally makes it a constrained region that a thread abort cannot
            ' interrupt.
            RuntimeHelpers.PrepareConstrainedRegions()
            Try

            Finally

                Dim count As Integer
                refCounts.TryGetValue(handle, count)

                If Not [handle].Equals(IntPtr.Zero) AndAlso Not count.Equals(0) Then
                    Release()
                    ' Zeroing the handle makes a second Dispose take the else branch.
                    [handle] = IntPtr.Zero
                    GC.SuppressFinalize(Me)
                Else
                    If count = 0 Then
                        refCounts.TryRemove(handle, 0)
                    End If
                    [handle] = IntPtr.Zero
                End If
            End Try

            Return True
        End Function

        Private Delegate Function D_AddRef(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> [this] As IUnknown) As Integer

        Private Delegate Function D_QueryInterface(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> [this] As IUnknown, <MarshalAs(UnmanagedType.LPStruct)> g As Guid, ByRef obj As IntPtr) As Structs.HResult

        Private Delegate Function D_Release(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> [this] As IUnknown) As Integer

    End Class

End Namespace
