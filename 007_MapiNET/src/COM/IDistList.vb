' Wraps a MAPI distribution-list object as an address-book container, handing the base class
' either a raw pointer or an existing IUnknown plus the distribution-list interface ID. It binds
' no vtable slots of its own.
Namespace COM
Public Class IDistList
    Inherits IABContainer

#Region "Constructors"
    Protected Sub New(prop As IntPtr, IID As Guid)
        MyBase.New(prop, IID)
    End Sub

    Public Sub New(prop As IntPtr)
        MyBase.New(prop, MapiGuids.Guids.IID_IDistList)
    End Sub

    Protected Sub New(Unk As IUnknown, iid As Guid)
        MyBase.New(Unk, iid)
    End Sub

    Public Sub New(Unk As IUnknown)
        MyBase.New(Unk, MapiGuids.Guids.IID_IDistList)
    End Sub
#End Region

    Protected Overrides Sub SetDelegates()
        MyBase.SetDelegates()
    End Sub
End Class
End Namespace
