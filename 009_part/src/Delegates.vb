''' <summary>
''' The callback shapes the engine's stages pass around: a plain action, and a three-argument copy
''' (from, to, kind) such as the folder property merge.
''' </summary>
Public Delegate Sub VoidCallback()
Public Delegate Sub CopyCallback(Of TFrom, TTo, TKind)(from As TFrom, [to] As TTo, kind As TKind)
