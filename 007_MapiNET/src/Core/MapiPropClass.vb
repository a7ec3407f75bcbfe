Imports Mapi.NET.Flags
Imports Mapi.NET.Wrappers

''' <summary>Property access to any MAPI object opened as IMAPIProp.</summary>
Public Class MapiPropClass
    Inherits MapiProps
    Implements IDisposable

    ''' <summary>
    ''' When set, Dispose releases the wrapped interface; when clear, the caller keeps ownership and
    ''' must release it.
    ''' </summary>
    Private ReadOnly _ownsProp As Boolean

    Public ReadOnly Property SessionID As Guid

    ''' <summary>With ownsProp the interface is released on Dispose.</summary>
    Public Sub New(prop As COM.IMAPIProp, ownsProp As Boolean, sessionID As Guid)
        MyBase.New(prop)
        _ownsProp = ownsProp
        Me.SessionID = sessionID
        ' Loads the full property cache immediately, so property reads work as soon as the object
        ' is constructed.
        RefreshProps()
    End Sub

    Public Overrides Sub RefreshProps()
        RefreshPropsInternal(CType(Nothing, IEnumerable(Of Tags)))
    End Sub

    Public Overrides Sub RefreshProps(PropsToGet As IEnumerable(Of Tags))
        RefreshPropsInternal(PropsToGet)
    End Sub

    Public Overrides Sub SaveChanges(Optional RefreshCache As Boolean = False)
        ' KeepOpenReadWrite leaves the object open for more edits after saving, so the wrapper
        ' stays usable.
        SaveChangesInternal(SaveChangesFlags.KeepOpenReadWrite Or SaveChangesFlags.ForceSave)
        If RefreshCache Then RefreshProps()
    End Sub

    Public Overrides Sub DeleteProps(ParamArray PropsToRemove() As Tags)
        DeletePropsInternal(PropsToRemove)
    End Sub

    Public Overrides Sub CopyProps(toObject As COM.IMAPIProp, OverwriteExisting As Boolean, ParamArray propsToCopy() As Tags)
        ' OverwriteExisting False maps to DontOverwriteProps, so properties the target already has
        ' are kept.
        CopyPropsInternal(toObject, MapiGuids.Guids.IID_IMAPIProp, If(OverwriteExisting, CopyToFlags.None, CopyToFlags.DontOverwriteProps), propsToCopy, Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only owned interfaces are released; a borrowed one is left for its owner.
        If _ownsProp Then _mapiProp?.Dispose()
    End Sub
End Class
