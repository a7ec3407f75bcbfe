' Declares the callback signatures used by ObjectTable(Of T). Triggers receive an object's Guid
' together with its value, and update triggers get both the old and the new object. Item
' processors also take a tag, either untyped or generic, and can set cancel through ByRef to stop
' further processing.
Imports System.IO, System.Text, System.Data.SQLite, System.Reflection
Imports System.Linq.Expressions

Partial Public Class ObjectTable(Of T)
    Implements IObjectTable, IDisposable

    Public Delegate Sub DeleteTrigger(objID As Guid, obj As T)
    Public Delegate Sub InsertTrigger(objID As Guid, obj As T)
    Public Delegate Sub UpdateTrigger(objID As Guid, OLD_obj As T, NEW_obj As T)

    Public Delegate Sub D_ItemProcessor(objID As Guid, obj As T, tag As Object, ByRef cancel As Boolean)
    Public Delegate Sub D_ItemProcessor(Of TagType)(objID As Guid, obj As T, tag As TagType, ByRef cancel As Boolean)

End Class
