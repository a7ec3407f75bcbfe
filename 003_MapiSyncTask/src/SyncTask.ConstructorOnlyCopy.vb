''' <summary>
''' Binds a task's source and target store types to its two descriptor type arguments.
''' </summary>
Public Class SyncTask(Of SourceDescType As StoreDescriptor, TargetDescType As StoreDescriptor)
   Inherits SyncTask

#Region " Interface "

   Public Sub New()
      MyBase.New(StoreDescriptor.StoreType(GetType(SourceDescType)), StoreDescriptor.StoreType(GetType(TargetDescType)))
   End Sub

#End Region

End Class
