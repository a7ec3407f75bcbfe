''' <summary>
''' Typed wrapper over the non-generic sync task. Its constructor passes the base class the store
''' type of each type argument, matched exactly, so an unlisted descriptor subclass yields Unknown.
''' Source and Target shadow the base properties and pass values straight through.
''' </summary>
Public Class SyncTask(Of SourceType As StoreDescriptor, TargetType As StoreDescriptor)
    Inherits SyncTask

    Public Sub New()
        MyBase.New(GetStoreTypeFromType(GetType(SourceType)), GetStoreTypeFromType(GetType(TargetType)))
    End Sub
    Private Shared Function [GetStoreTypeFromType](type As Type) As StoreTypes
        Return StoreDescriptor.StoreType(type)
    End Function

    Public Shadows Property Source As SourceType
        Get
            Return MyBase.Source
        End Get
        Set(value As SourceType)
            MyBase.Source = value
        End Set
    End Property

    Public Shadows Property Target As TargetType
        Get
            Return MyBase.Target
        End Get
        Set(value As TargetType)
            MyBase.Target = value
        End Set
    End Property
End Class
