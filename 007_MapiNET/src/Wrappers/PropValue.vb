' Wraps a single MAPI property value as a property tag plus the value's bytes, kept in one
' in-memory stream whose layout depends on the tag's type. Constructors fill that stream from a
' native SPropValue, raw bytes, a stream or a BinaryReader, and Factory fills it from a CLR object
' through the typed property setters. Typed getters read the same bytes back: scalars from offset
' 0, multi-valued data as a 4-byte count followed by elements, and strings with BinaryWriter's
' length prefix. Rule actions and restrictions are held as objects beside the stream. Conversion
' members marshal the value into unmanaged memory and record the buffer so FreeMapiBuffer can
' release it.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Wrappers
Partial Public Class PropValue

  ''' <summary>
  ''' Tag whose Type selects both the byte layout of _rawData and the typed accessor that Value
  ''' dispatches to; ChangePropTagType and SetMVI_Flag change it after construction without touching
  ''' the stored bytes.
  ''' </summary>
  Private _propTag As Structs.PropTag
  ''' <summary>
  ''' Rule actions decoded by the SPropValue constructor or assigned through RuleActions; used
  ''' instead of _rawData when the type is PT_ACTIONS.
  ''' </summary>
  Private _ruleActions As RuleAction()
  ''' <summary>
  ''' Restriction for PT_SRESTRICTION values, returned by Value in place of any bytes.
  ''' </summary>
  Private _ruleCondition As Mapi.NET.Wrappers.Restrictions.RestrictionBuilder
  Friend DoNotAllocateMore As Boolean

  ''' <summary>
  ''' Empty value with an 8-byte initial capacity; Factory starts from this, then sets the tag and
  ''' fills the stream through the typed setters.
  ''' </summary>
  Public Sub New()
    _rawData = New MemoryStream(8)
    _rawData.Position = 0
  End Sub

  ''' <summary>
  ''' This constructor should be used when creating PropValue bound to a Tag using standard format (no dynamically assigned PROP_ID)
  ''' </summary>
  ''' <param name="prop">The <see cref="Structs.SPropValue" /> to construct from.</param>
  Public Sub New(prop As Structs.SPropValue)
    ' The stream is expandable, so the 8-byte capacity is only a starting size; every branch below
    ' writes from position 0 through this one BinaryWriter.
    _rawData = New MemoryStream(8)
    Dim bw = New BinaryWriter(_rawData)
    _propTag = prop.PropTag
    ' Error state is fixed here from the tag; the PT_ERROR case below stores the code as a 4-byte
    ' integer, which is the length the typed getters test for.
    _isError = _propTag.Type = Enums.PROP_TYPE.PT_ERROR


    Select Case prop.PropTag.Type
      Case Enums.PROP_TYPE.PT_BINARY

        ' Single-valued binary is stored bare, with no length prefix, so Bytes returns it
        ' unchanged and Size equals the byte count.
        bw.Write(prop.Value.Bytes, 0, prop.Value.Bytes.Length)
      Case Enums.PROP_TYPE.PT_SRESTRICTION

        ' Restrictions are not serialized; the object is kept and returned by Value and
        ' RuleCondition.
        Dim ruleCon = prop.Value.RuleConditions
        _ruleCondition = ruleCon

        If _ruleCondition IsNot Nothing Then Debug.WriteLine(_ruleCondition.ToString)
      Case Enums.PROP_TYPE.PT_ACTIONS
        Dim ruleActionsList As New List(Of RuleAction)
        Dim ruleActions = prop.Value.RuleActions

        ' Each native action becomes a wrapper subclass chosen by ActionType; every branch copies
        ' the same common fields (type, flavor, property tags, restriction, flags) and then the
        ' data specific to that operation. Action types with no Case are dropped, so the resulting
        ' array can be shorter than the native list.
        For Each action As Structs.RuleAction In ruleActions.Actions

          Select Case action.ActionType
            Case Enums.ActionType.OP_MOVE
              Dim moveAct As New MoveAction
              moveAct.ActionType = Enums.ActionType.OP_MOVE
              moveAct.ActionFlavor = action.ActionSubType
              moveAct.ActionProps = action.PropTags.TagIDs
              moveAct.ActionRestriction = action.Restriction.Restriction
              moveAct.Flags = action.Flags

              ' Store and folder entry IDs are built from pointer and length pairs in the
              ' move/copy operation data.
              moveAct.StoreID = EntryID.FromPointer(action.RuleOperation.MoveCopyAction.StoreID, action.RuleOperation.MoveCopyAction.StoreIDLength, True)
              moveAct.FolderID = EntryID.FromPointer(action.RuleOperation.MoveCopyAction.FolderID, action.RuleOperation.MoveCopyAction.FolderIDLength, True)
              ruleActionsList.Add(moveAct)
            Case Enums.ActionType.OP_COPY
              Dim moveAct As New CopyAction
              moveAct.ActionType = Enums.ActionType.OP_COPY
              moveAct.ActionFlavor = action.ActionSubType
              moveAct.ActionProps = action.PropTags.TagIDs
              moveAct.ActionRestriction = action.Restriction.Restriction
              moveAct.Flags = action.Flags

              moveAct.StoreID = EntryID.FromPointer(action.RuleOperation.MoveCopyAction.StoreID, action.RuleOperation.MoveCopyAction.StoreIDLength, True)
              moveAct.FolderID = EntryID.FromPointer(action.RuleOperation.MoveCopyAction.FolderID, action.RuleOperation.MoveCopyAction.FolderIDLength, True)
              ruleActionsList.Add(moveAct)
            Case Enums.ActionType.OP_FORWARD
              Dim forwardAction As New ForwardAction
              forwardAction.ActionType = Enums.ActionType.OP_FORWARD
              forwardAction.ActionFlavor = action.ActionSubType
              forwardAction.ActionProps = action.PropTags.TagIDs
              forwardAction.ActionRestriction = action.Restriction.Restriction
              forwardAction.Flags = action.Flags

              ' Forward and delegate actions read the same address-list member of the operation
              ' data; each address entry's property array is added as one recipient.
              Dim forwardsCount As Structs.LPADRList = action.RuleOperation.ForwardAction
              Dim forwards As Structs.ADRList = forwardsCount.AddrList
              For Each entry In forwards.Addresses

                forwardAction.Addresses.Add(entry.Props)
              Next

              ruleActionsList.Add(forwardAction)
            Case Enums.ActionType.OP_BOUNCE
              Dim bounceAct As New BounceAction
              bounceAct.ActionType = Enums.ActionType.OP_BOUNCE
              bounceAct.ActionFlavor = action.ActionSubType
              bounceAct.ActionProps = action.PropTags.TagIDs
              bounceAct.ActionRestriction = action.Restriction.Restriction
              bounceAct.Flags = action.Flags
              ' For a bounce, the operation data holds the bounce code itself rather than a
              ' pointer.
              bounceAct.ErrorCode = action.RuleOperation.BounceAction
              ruleActionsList.Add(bounceAct)
            Case Enums.ActionType.OP_DELEGATE
              Dim forwardAction As New DelegateAction
              forwardAction.ActionType = Enums.ActionType.OP_DELEGATE
              forwardAction.ActionFlavor = action.ActionSubType
              forwardAction.ActionProps = action.PropTags.TagIDs
              forwardAction.ActionRestriction = action.Restriction.Restriction
              forwardAction.Flags = action.Flags

              Dim forwardsCount As Structs.LPADRList = action.RuleOperation.ForwardAction
              Dim forwards As Structs.ADRList = forwardsCount.AddrList
              For Each entry In forwards.Addresses

                forwardAction.Addresses.Add(entry.Props)
              Next

              ruleActionsList.Add(forwardAction)
            Case Enums.ActionType.OP_DELETE
              Dim deleteAction As New DeleteAction
              deleteAction.ActionType = Enums.ActionType.OP_DELETE
              deleteAction.ActionFlavor = action.ActionSubType
              deleteAction.ActionProps = action.PropTags.TagIDs
              deleteAction.ActionRestriction = action.Restriction.Restriction
              deleteAction.Flags = action.Flags

              ruleActionsList.Add(deleteAction)
            Case Enums.ActionType.OP_MARKREAD
              Dim markAction As New MarkReadAction
              markAction.ActionType = Enums.ActionType.OP_MARKREAD
              markAction.ActionFlavor = action.ActionSubType
              markAction.ActionProps = action.PropTags.TagIDs
              markAction.ActionRestriction = action.Restriction.Restriction
              markAction.Flags = action.Flags

              ruleActionsList.Add(markAction)
            Case Enums.ActionType.OP_OOF_REPLY
              Dim replyAct As New OOFReplyAction
              replyAct.ActionType = Enums.ActionType.OP_OOF_REPLY
              replyAct.ActionFlavor = action.ActionSubType
              replyAct.ActionProps = action.PropTags.TagIDs
              replyAct.ActionRestriction = action.Restriction.Restriction
              replyAct.Flags = action.Flags
              ' Reply actions carry a pointer and length for the reply message's entry ID and a
              ' GUID for the template.
              replyAct.ReplyID = EntryID.FromPointer(action.RuleOperation.ReplyAction.EntryID, action.RuleOperation.ReplyAction.EntryIDLength, True)
              replyAct.ReplyTemplateID = action.RuleOperation.ReplyAction.ReplyTemplateGuid

              ruleActionsList.Add(replyAct)
            Case Enums.ActionType.OP_REPLY
              Dim replyAct As New ReplyAction
              replyAct.ActionType = Enums.ActionType.OP_REPLY
              replyAct.ActionFlavor = action.ActionSubType
              replyAct.ActionProps = action.PropTags.TagIDs
              replyAct.ActionRestriction = action.Restriction.Restriction
              replyAct.Flags = action.Flags
              replyAct.ReplyID = EntryID.FromPointer(action.RuleOperation.ReplyAction.EntryID, action.RuleOperation.ReplyAction.EntryIDLength, True)
              replyAct.ReplyTemplateID = action.RuleOperation.ReplyAction.ReplyTemplateGuid
              ruleActionsList.Add(replyAct)
            Case Enums.ActionType.OP_TAG
              Dim tagAction As New PropTagAction
              tagAction.ActionType = Enums.ActionType.OP_TAG
              tagAction.ActionFlavor = action.ActionSubType
              tagAction.ActionProps = action.PropTags.TagIDs
              tagAction.ActionRestriction = action.Restriction.Restriction
              tagAction.Flags = action.Flags
              tagAction.Prop = action.RuleOperation.PropTagAction
              ruleActionsList.Add(tagAction)
            Case Enums.ActionType.OP_DEFER_ACTION
              Dim deferAction As New DeferredAction
              ' SetLength runs before GetBuffer so the backing array is at least DataLen bytes;
              ' Marshal.Copy then fills it straight from the native pointer. For a DataLen of 12,
              ' the stream becomes 12 bytes long and all 12 are copied.
              deferAction.Data = New MemoryStream
              CType(deferAction.Data, MemoryStream).SetLength(action.RuleOperation.DeferredAction.DataLen)
              deferAction.ActionType = Enums.ActionType.OP_DEFER_ACTION
              deferAction.ActionFlavor = action.ActionSubType
              deferAction.ActionProps = action.PropTags.TagIDs
              deferAction.ActionRestriction = action.Restriction.Restriction
              deferAction.Flags = action.Flags
              Marshal.Copy(action.RuleOperation.DeferredAction.Data, CType(deferAction.Data, MemoryStream).GetBuffer, 0, action.RuleOperation.DeferredAction.DataLen)
              ruleActionsList.Add(deferAction)
          End Select

        Next
        ' Actions are kept only as objects; _rawData stays empty for PT_ACTIONS.
        _ruleActions = ruleActionsList.ToArray

      Case Enums.PROP_TYPE.PT_BOOLEAN
        ' Booleans take one byte, 1 or 0, which the Boolean getter reads from offset 0.
        If prop.Value.Boolean Then
          _rawData.WriteByte(1)
        Else
          _rawData.WriteByte(0)
        End If

      Case Enums.PROP_TYPE.PT_CLSID
        ' GUIDs are stored as the 16 bytes of ToByteArray, the same layout the GUID getter
        ' rebuilds.
        bw.Write(prop.Value.GUID.ToByteArray, 0, 16)
      Case Enums.PROP_TYPE.PT_DOUBLE
        bw.Write(prop.Value.Double)
      Case Enums.PROP_TYPE.PT_ERROR
        bw.Write(prop.Value.Integer)
      Case Enums.PROP_TYPE.PT_FLOAT
        bw.Write(prop.Value.Single)
      Case Enums.PROP_TYPE.PT_I2
        bw.Write(prop.Value.Short)
      Case Enums.PROP_TYPE.PT_LONG
        bw.Write(prop.Value.Integer)
      Case Enums.PROP_TYPE.PT_I8
        bw.Write(prop.Value.Long)
      Case Enums.PROP_TYPE.PT_NULL
        'Do Nothing
      Case Enums.PROP_TYPE.PT_STRING8
        ' BinaryWriter writes a length prefix followed by UTF-8 bytes, which the String getter
        ' reads back with BinaryReader.ReadString; the ANSI and Unicode types share this encoding
        ' inside the stream.
        bw.Write(prop.Value.AnsiString)
      Case Enums.PROP_TYPE.PT_TSTRING, Enums.PROP_TYPE.PT_UNICODE
        bw.Write(prop.Value.UniString)

      Case Enums.PROP_TYPE.PT_SYSTIME
        ' Times are stored as .NET ticks rather than as a FILETIME, and SysTime rebuilds the Date
        ' from those ticks.
        bw.Write(prop.Value.SysTime.Ticks)

      Case Else 'Is likely a multi-valued field

        ' The type is tested against &H1000, which this code treats as the multi-valued marker,
        ' and the low 12 bits give the element type: for a type of &H1000 Or T, the inner Select
        ' sees T. Types matching neither branch leave the stream empty.
        If (prop.PropTag.Type And &HF000) = &H1000 Then
          Select Case CType(prop.PropTag.Type And &HFFF, Enums.PROP_TYPE)
            Case Enums.PROP_TYPE.PT_BINARY
              Dim uperBound = prop.Value.BinaryArray
              ' An empty array leaves a zero-length stream rather than a count of 0, so the array
              ' getters return Nothing for it.
              If uperBound.Length = 0 Then
                _rawData.SetLength(0)
              Else
                ' Capacity is only a starting size; the writer grows the stream as needed. The
                ' layout is the count, then for each element a 4-byte length and its bytes: arrays
                ' of 3 and 1 bytes give 4 + (4+3) + (4+1) = 16 bytes, which is what BinaryArray
                ' reads.
                _rawData.Capacity = uperBound.Length + 4
                bw.Write(uperBound.GetUpperBound(0) + 1)
                For i As Integer = 0 To uperBound.GetUpperBound(0)
                  bw.Write(prop.Value.BinaryArray(i).Length)
                  bw.Write(prop.Value.BinaryArray(i), 0, prop.Value.BinaryArray(i).Length)
                Next

              End If
            Case Enums.PROP_TYPE.PT_CLSID
              Dim toWrite = prop.Value.GuidArray
              If toWrite.Length = 0 Then
                _rawData.SetLength(0)
              Else
                ' Fixed-size elements follow the count at 16 bytes per GUID, so 2 GUIDs make 4 +
                ' 32 = 36 bytes.
                _rawData.Capacity = toWrite.Length * 16 + 4
                bw.Write(toWrite.Length)
                For Each x As Guid In toWrite
                  bw.Write(x.ToByteArray)

                Next

              End If

            Case Enums.PROP_TYPE.PT_DOUBLE
              Dim toWrite = prop.Value.DoubleArray
              If toWrite.Length = 0 Then
                _rawData.SetLength(0)
              Else
                ' Numeric arrays all use this layout: a 4-byte count followed by the elements at
                ' their natural width (8 bytes for doubles), which the typed array getters copy
                ' out after skipping the count.
                _rawData.Capacity = toWrite.Length * 8 + 4
                bw.Write(toWrite.Length)
                For Each x As Double In toWrite
                  bw.Write(x)
                Next
              End If


            Case Enums.PROP_TYPE.PT_FLOAT
              Dim toWrite = prop.Value.SingleArray
              If toWrite.Length = 0 Then
                _rawData.SetLength(0)
              Else
                _rawData.Capacity = toWrite.Length * 4 + 4
                bw.Write(toWrite.Length)
                For Each x As Single In toWrite
                  bw.Write(x)
                Next
              End If

            Case Enums.PROP_TYPE.PT_I2
              Dim toWrite = prop.Value.ShortArray
              If toWrite.Length = 0 Then
                _rawData.SetLength(0)
              Else
                ' Same count-then-elements layout at 2 bytes each; 3 shorts make 4 + 6 = 10 bytes,
                ' matching what ShortArray reads.
                _rawData.Capacity = toWrite.Length * 2 + 4
                bw.Write(toWrite.Length)
                For Each x As Short In toWrite
                  bw.Write(x)
                Next
              End If
            Case Enums.PROP_TYPE.PT_LONG
              Dim toWrite = prop.Value.IntegerArray
              If toWrite.Length = 0 Then
                _rawData.SetLength(0)
              Else
                _rawData.Capacity = toWrite.Length * 4 + 4
                bw.Write(toWrite.Length)
                For Each x As Integer In toWrite
                  bw.Write(x)
                Next
              End If

            Case Enums.PROP_TYPE.PT_I8
              Dim toWrite = prop.Value.LongArray
              If toWrite.Length = 0 Then
                _rawData.SetLength(0)
              Else
                _rawData.Capacity = toWrite.Length * 8 + 4
                bw.Write(toWrite.Length)
                For Each x As Long In toWrite
                  bw.Write(x)
                Next
              End If


            Case Enums.PROP_TYPE.PT_STRING8
              Dim toWrite = prop.Value.AnsiStringArray
              If toWrite.Length = 0 Then
                _rawData.SetLength(0)
              Else
                ' Capacity counts characters, not encoded bytes or length prefixes, so it is only
                ' an initial size. Each string is written length-prefixed after the count, in the
                ' order StringArray reads them back.
                _rawData.Capacity = 4 + toWrite.Sum(Function(__) __.Length)
                bw.Write(toWrite.Length)
                For Each s As String In toWrite
                  bw.Write(s)
                Next
              End If

            Case Enums.PROP_TYPE.PT_TSTRING, Enums.PROP_TYPE.PT_UNICODE
              Dim toWrite = prop.Value.UniStringArray
              If toWrite.Length = 0 Then
                _rawData.SetLength(0)
              Else
                _rawData.Capacity = 4 + toWrite.Sum(Function(__) __.Length)
                bw.Write(toWrite.Length)
                For Each s As String In toWrite
                  bw.Write(s)
                Next
              End If

            Case Enums.PROP_TYPE.PT_SYSTIME
              Dim toWrite = prop.Value.DateArray
              If toWrite.Length = 0 Then
                _rawData.SetLength(0)
              Else
                ' Each date is stored as its 8-byte tick count after the count, as DateArray
                ' expects.
                _rawData.Capacity = toWrite.Length * 8 + 4
                bw.Write(toWrite.Length)
                For Each d As Date In toWrite
                  bw.Write(d.Ticks)
                Next
              End If

          End Select

        End If


    End Select

  End Sub


  ''' <summary>
  ''' Create a <see cref="PropValue"/> object bound to a <see cref="Tags"/> tag from the value's raw bytes.
  ''' </summary>
  Public Sub New(tag As Tags, value() As Byte)
    ' Bytes are copied with no interpretation, so the caller must supply them in the layout the
    ' tag's type expects, including the 4-byte count first for a multi-valued type.
    _propTag = tag
    _isError = _propTag.Type = Enums.PROP_TYPE.PT_ERROR
    _rawData = New MemoryStream()
    _rawData.Write(value, 0, value.Length)
    _rawData.Position = 0

  End Sub

  ''' <summary>
  ''' Creates a PropValue object bound to a specific Tag
  ''' </summary>
  ''' <param name="tag">The Tag to bind to</param>
  ''' <param name="value">The stream containing the <see cref="PropValue"/>'s value bytes</param>
  ''' <param name="offset">The offset to read bytes from</param>
  Public Sub New(tag As Tags, value As Stream, offset As Integer, length As Integer)
    _propTag = tag
    _isError = _propTag.Type = Enums.PROP_TYPE.PT_ERROR
    _rawData = New MemoryStream()
    ' For a length of 0, Dim rdrBytes(-1) creates an empty array, so nothing is stored.
    Dim rdrBytes(length - 1) As Byte
    ' The caller's stream position is saved and restored, so this read at an absolute offset does
    ' not disturb sequential reading elsewhere.
    Dim pos = value.Position
    value.Position = offset
    value.Read(rdrBytes, 0, length)
    value.Position = pos
    _rawData.Write(rdrBytes, 0, rdrBytes.Length)
  End Sub
  ''' <summary>
  ''' Reads from the caller's current position and leaves it advanced by the bytes read, unlike the
  ''' overload that takes an offset.
  ''' </summary>
  Public Sub New(tag As Tags, value As Stream, length As Integer)
    _propTag = tag
    _isError = _propTag.Type = Enums.PROP_TYPE.PT_ERROR
    _rawData = New MemoryStream()
    Dim rdrBytes(length - 1) As Byte
    value.Read(rdrBytes, 0, length)
    _rawData.Write(rdrBytes, 0, rdrBytes.Length)
  End Sub

  ''' <summary>
  ''' Create a <see cref="PropValue"/> object bound to a <see cref="Tags"/> tag, using lookahead to get the tag's
  ''' proper value type.
  ''' </summary>
  ''' <param name="tag">The <see cref="Tags"/> value to use</param>
  ''' <param name="value">The <see cref="BinaryReader"/> to read value from</param>
  Public Sub New(tag As Tags, value As BinaryReader)
    _propTag = tag
    _isError = _propTag.Type = Enums.PROP_TYPE.PT_ERROR
    _rawData = New MemoryStream()

    ' Reads one value in the layout the typed setters and the SPropValue constructor produce,
    ' advancing the reader past it.
    Select Case CType(tag, Structs.PropTag).Type
      Case Enums.PROP_TYPE.PT_BINARY
        ' Binary arrives length-prefixed, but only the bytes are kept. It is read in 4096-byte
        ' chunks, so a 10000-byte value is read as 4096, 4096 and a final 1808.
        Dim length = value.ReadInt32
        While length > 4096
          _rawData.Write(value.ReadBytes(4096), 0, 4096)
          length -= 4096
        End While

        If length > 0 Then
          _rawData.Write(value.ReadBytes(length), 0, length)
        End If

      Case Enums.PROP_TYPE.PT_BOOLEAN
        ' CByte(True) is 255 in Visual Basic, so true is stored as 255; the Boolean getter treats
        ' any non-zero byte as True.
        _rawData.WriteByte(CByte(value.ReadBoolean))
      Case Enums.PROP_TYPE.PT_CLSID
        _rawData.Write(value.ReadBytes(16), 0, 16)
      Case Enums.PROP_TYPE.PT_DOUBLE
        ' Scalars are re-encoded with BitConverter so they sit at offset 0 in machine byte order,
        ' where the typed getters read them.
        _rawData.Write(BitConverter.GetBytes(value.ReadDouble), 0, 8)
      Case Enums.PROP_TYPE.PT_ERROR
        _rawData.Write(BitConverter.GetBytes(value.ReadUInt32), 0, 4)
      Case Enums.PROP_TYPE.PT_FLOAT
        _rawData.Write(BitConverter.GetBytes(value.ReadSingle), 0, 4)
      Case Enums.PROP_TYPE.PT_I2
        _rawData.Write(BitConverter.GetBytes(value.ReadInt16), 0, 2)
      Case Enums.PROP_TYPE.PT_LONG
        _rawData.Write(BitConverter.GetBytes(value.ReadInt32), 0, 4)

      Case Enums.PROP_TYPE.PT_I8
        _rawData.Write(BitConverter.GetBytes(value.ReadInt64), 0, 8)

      Case Enums.PROP_TYPE.PT_STRING8, Enums.PROP_TYPE.PT_TSTRING, Enums.PROP_TYPE.PT_UNICODE
        ' ReadString expects BinaryWriter's length prefix, and the string is rewritten in the same
        ' form so the String getter can decode it.
        Dim s = value.ReadString
        Dim rdrStream = New BinaryWriter(_rawData)
        rdrStream.Write(s)


      Case Enums.PROP_TYPE.PT_SYSTIME
        ' The 8 bytes are copied unchanged, so they must already be a tick count for SysTime to
        ' read them.
        _rawData.Write(value.ReadBytes(8), 0, 8)

      Case Else 'Is likely a multi-valued field (but fall back to binary values if it isn't)
        ' The count is read first and copied into the stream so the array getters find it in the
        ' first 4 bytes; each element is then read in its core type's format. Binary elements keep
        ' their length prefix here, unlike a single binary value.
        If CType(tag, Structs.PropTag).IsMultiValued Then
          Dim vals = value.ReadInt32
          _rawData.Write(BitConverter.GetBytes(vals), 0, 4)
          For I As Integer = 0 To vals - 1
            Select Case CType(tag, Structs.PropTag).CoreType

              Case Enums.PROP_TYPE.PT_BINARY
                Dim length = value.ReadInt32
                _rawData.Write(BitConverter.GetBytes(length), 0, 4)
                While length > 4096
                  _rawData.Write(value.ReadBytes(4096), 0, 4096)
                  length -= 4096
                End While

                If length > 0 Then
                  _rawData.Write(value.ReadBytes(length), 0, length)
                End If

              Case Enums.PROP_TYPE.PT_BOOLEAN
                _rawData.WriteByte(CByte(value.ReadBoolean))
              Case Enums.PROP_TYPE.PT_CLSID
                _rawData.Write(value.ReadBytes(16), 0, 16)
              Case Enums.PROP_TYPE.PT_DOUBLE
                _rawData.Write(BitConverter.GetBytes(value.ReadDouble), 0, 8)

              Case Enums.PROP_TYPE.PT_ERROR
                _rawData.Write(BitConverter.GetBytes(value.ReadUInt32), 0, 4)

              Case Enums.PROP_TYPE.PT_FLOAT
                _rawData.Write(BitConverter.GetBytes(value.ReadSingle), 0, 4)
              Case Enums.PROP_TYPE.PT_I2
                _rawData.Write(BitConverter.GetBytes(value.ReadInt16), 0, 2)

              Case Enums.PROP_TYPE.PT_LONG
                _rawData.Write(BitConverter.GetBytes(value.ReadInt32), 0, 4)

              Case Enums.PROP_TYPE.PT_I8
                _rawData.Write(BitConverter.GetBytes(value.ReadInt64), 0, 8)

              Case Enums.PROP_TYPE.PT_STRING8, Enums.PROP_TYPE.PT_TSTRING, Enums.PROP_TYPE.PT_UNICODE
                Dim s = value.ReadString
                Dim rdrStream = New BinaryWriter(_rawData)
                rdrStream.Write(s)


              Case Enums.PROP_TYPE.PT_SYSTIME
                _rawData.Write(value.ReadBytes(8), 0, 8)
            End Select

          Next
        Else
          Debugger.Break()
        End If
    End Select


  End Sub

  ''' <summary>
  ''' Builds an error value: the code is written into the first 4 bytes through the UInteger setter,
  ''' where MapiError and the error checks in the typed getters look for it.
  ''' </summary>
  Friend Sub New(Tag As Tags, [Error] As Structs.HResult)
    ' Success results are rejected because an error value must carry a failure code.
    If [Error].Success = True Then Throw New ArgumentException("The 'Error' parameter must be a non-success error.")
    _propTag = Tag
    _isError = True
    _rawData = New MemoryStream
    Me.UInteger = [Error].MapiError
    _hResult = [Error]
  End Sub

  Private _hResult As Structs.HResult
  ''' <summary>
  ''' The HResult passed to the error constructor; for values built any other way it stays at its
  ''' default.
  ''' </summary>
  Public ReadOnly Property HResult As Structs.HResult
    Get
      Return _hResult
    End Get
  End Property

  ''' <summary>
  ''' Tells the <see cref="PropValue" /> to use or-in the '<see cref="Enums.PROP_TYPE.PT_MV_FLAG" />' bit-field to
  ''' designate
  ''' that the property value is a multi-valued instance of the <see cref="CoreType" />
  ''' </summary>
  Friend Sub SetMVI_Flag()
    _propTag.SetMultiValueInstanceFlag()
  End Sub

  ''' <summary>
  ''' Changes a <see cref="PropValue" />'s <see cref="Enums.PROP_TYPE" />.
  ''' <para>
  ''' <note type="warning">WARNING: This is DANGEROUS!  Do not use.</note>
  ''' Reserved for internal use.
  ''' </para>
  ''' </summary>
  ''' <param name="newType">The new <see cref="Enums.PROP_TYPE" /></param>
  Friend Sub ChangePropTagType(newType As Enums.PROP_TYPE)
    ' Only the tag changes. The bytes keep the old type's layout, so typed getters will read them
    ' as if they had the new type's layout.
    _propTag.Type = newType
  End Sub

  ''' <summary>
  ''' The <see cref="PropValue" />'s <see cref="Structs.PropTag" />
  ''' </summary>
  ''' <returns>The <see cref="Structs.PropTag" /> for the <see cref="PropValue" />.</returns>
  Public ReadOnly Property PropTag As Structs.PropTag
    Get
      Return _propTag
    End Get
  End Property

  ''' <summary>
  ''' Uses Bytes, so for PT_STRING8 and PT_UNICODE the size is the encoded text length, not the
  ''' stream length, and for a 4-byte error it is 0.
  ''' </summary>
  Public ReadOnly Property Size As Integer
    Get
      Return Bytes.Length
    End Get
  End Property

  ''' <summary>
  ''' Gets or sets the <see cref="RuleAction" /> array value of this <see cref="PropValue" />.
  ''' </summary>
  ''' <value>An array of <see cref="RuleAction" /> objects or derived types.</value>
  ''' <returns>The array of <see cref="RuleAction" /> objects for this instance.</returns>
  Public Property RuleActions As RuleAction()
    Get
      Return _ruleActions
    End Get
    Set(value As RuleAction())
      _ruleActions = value
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the <see cref="Restriction" /> value of this <see cref="PropValue" />.
  ''' </summary>
  ''' <value>An instance of a <see cref="Restriction" /> derived object.</value>
  ''' <returns>A <see cref="Restriction" /> derived object.</returns>
  Public Property RuleCondition As Mapi.NET.Wrappers.Restrictions.RestrictionBuilder
    Get
      Return _ruleCondition
    End Get
    Set(value As Mapi.NET.Wrappers.Restrictions.RestrictionBuilder)
      _ruleCondition = value
    End Set
  End Property



  ''' <summary>
  ''' Gets the native CLR value of this <see cref="PropValue" />.
  ''' </summary>
  ''' <returns>
  ''' The value object as it's underlying type it was before its conversion to a MAPI structure.
  ''' <br />
  ''' <note type="note">
  ''' This property will usually be an array based on the <see cref="PropTag" />'s type, or a
  ''' <see cref="Structs.HResult" /> value.
  ''' </note>
  ''' </returns>
  ''' <value>
  ''' A <strong>CLR Object</strong> containing the converted MAPI value. 
  ''' </value>
  ''' <remarks>This property is read-only and to set the value use the <see cref="PropValue" /> object's constructor,
  ''' or use the '<see cref="StoreObject" />.Properties' to access to the <see cref="PropValue" /> instance.</remarks>
  Public ReadOnly Property Value(Optional UnsignedNumerics As Boolean = False) As Object
    Get

      ' Dispatches on the exact tag type: scalar types go to the matching typed getter, and
      ' UnsignedNumerics selects the unsigned reading of the same bytes for 16, 32 and 64-bit
      ' integers.
      Select Case PropTag.Type
        Case Enums.PROP_TYPE.PT_ACTIONS
          Return _ruleActions
        Case Enums.PROP_TYPE.PT_SRESTRICTION
          Return _ruleCondition
        Case Enums.PROP_TYPE.PT_BINARY
          Return Bytes
        Case Enums.PROP_TYPE.PT_BOOLEAN
          Return [Boolean]
        Case Enums.PROP_TYPE.PT_CLSID
          Return GUID
        Case Enums.PROP_TYPE.PT_DOUBLE
          Return [Double]
        Case Enums.PROP_TYPE.PT_FLOAT
          Return [Single]
        Case Enums.PROP_TYPE.PT_I2
          ' On a little-endian machine the bytes 40 9C read as 40000 when unsigned and as -25536
          ' when signed.
          If UnsignedNumerics = True Then
            Return [UShort]
          Else
            Return [Short]
          End If

        Case Enums.PROP_TYPE.PT_LONG
          If UnsignedNumerics = True Then
            Return [UInteger]
          Else
            Return [Integer]
          End If

        Case Enums.PROP_TYPE.PT_I8
          If UnsignedNumerics = True Then
            Return [ULong]
          Else
            Return [Long]
          End If

        Case Enums.PROP_TYPE.PT_STRING8, Enums.PROP_TYPE.PT_UNICODE
          Return [String]
        Case Enums.PROP_TYPE.PT_SYSTIME
          Return SysTime
        Case Else

          ' &HF000 And &H1000 is &H1000, so this tests only the multi-valued bit, and the low 12
          ' bits then select the array accessor. Type codes that match no case fall through to
          ' Return Nothing.
          If (PropTag.Type And &HF000 And &H1000) = &H1000 Then
            Select Case CType(PropTag.Type And &HFFF, Enums.PROP_TYPE)
              Case Enums.PROP_TYPE.PT_BINARY
                Return BinaryArray
              Case Enums.PROP_TYPE.PT_CLSID
                Return GuidArray
              Case Enums.PROP_TYPE.PT_DOUBLE
                Return DoubleArray
              Case Enums.PROP_TYPE.PT_FLOAT
                Return SingleArray
              Case Enums.PROP_TYPE.PT_I2
                Return ShortArray
              Case Enums.PROP_TYPE.PT_LONG
                Return IntegerArray
              Case Enums.PROP_TYPE.PT_I8
                Return LongArray
              Case Enums.PROP_TYPE.PT_STRING8, Enums.PROP_TYPE.PT_TSTRING, Enums.PROP_TYPE.PT_UNICODE
                Return StringArray
              Case Enums.PROP_TYPE.PT_SYSTIME
                Return DateArray
            End Select
          End If

      End Select
      Return Nothing
    End Get

  End Property

  ''' <summary>
  ''' Holds the value bytes in the layout chosen by the tag type: scalars at offset 0, multi-valued
  ''' data as a 4-byte count then the elements, strings length-prefixed. Several getters read
  ''' GetBuffer directly, so only bytes below Length are meaningful.
  ''' </summary>
  Private ReadOnly _rawData As MemoryStream
  ''' <summary>
  ''' Unmanaged buffer most recently recorded by WriteToBuffer or by the IntPtr conversion;
  ''' FreeMapiBuffer releases it.
  ''' </summary>
  Friend _rootBuffer As IntPtr


  Public Sub FreeMapiBuffer()
    ' Releases the buffer only while the buffer manager still tracks it, then clears the pointer,
    ' so a second call does nothing.
    If _rootBuffer <> IntPtr.Zero Then
      If Utils.Utils.MapiBuffers.ContainsKey(_rootBuffer) Then Utils.Utils.MapiBuffers.Release(_rootBuffer, Utils.BufferManager.ReleaseType.FreeBuffer, False)
      _rootBuffer = IntPtr.Zero
    End If
  End Sub

  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
  <System.ComponentModel.Browsable(False)>
  Friend Sub NoFinalizer()
    ' Tells the runtime not to finalize this instance; WriteToBuffer calls it when its NoFinalizer
    ' argument is True.
    GC.SuppressFinalize(Me)

  End Sub


  ''' <summary>
  ''' Cache for IsEntryID, Nothing until the first call computes it.
  ''' </summary>
  Private _isEntryID As Boolean?

  Public ReadOnly Property IsEntryID As Boolean
    Get
      ' Computed once: a PT_BINARY value counts as an entry ID when its property ID is one of the
      ' TagTypes.EntryIDs enum values. Because the result is cached, a later ChangePropTagType
      ' does not change it.
      If Not _isEntryID.HasValue Then

        If PropTag.Type = Enums.PROP_TYPE.PT_BINARY Then
          If [Enum]. _
                GetValues(GetType(TagTypes.EntryIDs)). _
                Cast(Of TagTypes.EntryIDs). _
                Contains(PropTag.Prop) Then

            _isEntryID = True
          Else
            _isEntryID = False

          End If
        Else
          _isEntryID = False

        End If
      Else
        Return _isEntryID
      End If
      Return _isEntryID.Value
    End Get

  End Property

  ''' <summary>
  ''' Set at construction from the tag, or by Factory when it is given an HResult value, so a value
  ''' can be an error even when its tag type is not PT_ERROR.
  ''' </summary>
  Private _isError As Boolean

  Public ReadOnly Property IsError As Boolean
    Get
      Return _propTag.Type = Enums.PROP_TYPE.PT_ERROR OrElse _isError
    End Get
  End Property

  Public ReadOnly Property MapiError As Enums.Mapi_Error
    Get
      If Me.IsError Then
        ' The code is the first 4 bytes read as unsigned, where the error constructor and the
        ' PT_ERROR cases store it.
        Return CType(Me.UInteger, Enums.Mapi_Error)
      Else
        Return Enums.Mapi_Error.Success
      End If
    End Get
  End Property

  ''' <summary>
  ''' Guards _rawData. SyncLock is re-entrant, so getters such as SysTime and Bytes can call other
  ''' locked accessors on the same thread.
  ''' </summary>
  Private ReadOnly _locker As Object = New Object

  Public Property [UShort] As UInt16
    Get
      SyncLock _locker
        ' A 4-byte stream on an error value holds the error code, not data, so the getter returns
        ' a default instead; several typed getters make the same check.
        If _rawData.Length = 4 AndAlso Me.IsError = True Then
          Return 0
        Else

          Return BitConverter.ToUInt16(_rawData.GetBuffer, 0)

        End If
      End SyncLock
    End Get
    Set(value As UInt16)
      SyncLock _locker
        ' Setters overwrite from offset 0 without changing Length, so a longer existing stream
        ' keeps its trailing bytes.
        _rawData.Position = 0
        _rawData.Write(BitConverter.GetBytes(value), 0, System.Runtime.InteropServices.Marshal.SizeOf(value))
      End SyncLock

    End Set
  End Property

  Public Property [Short] As Int16
    Get
      SyncLock _locker
        If _rawData.Length = 4 AndAlso Me.IsError = True Then
          Return 0
        Else

          Return BitConverter.ToInt16(_rawData.GetBuffer, 0)

        End If
      End SyncLock
    End Get
    Set(value As Int16)
      SyncLock _locker
        _rawData.Position = 0
        _rawData.Write(BitConverter.GetBytes(value), 0, System.Runtime.InteropServices.Marshal.SizeOf(value))
      End SyncLock

    End Set
  End Property

  Public Property [Integer] As Integer
    Get
      SyncLock _locker
        ' There is no error check here: for an error this returns the code, and for multi-valued
        ' data it returns the element count, which the array getters rely on.
        Return BitConverter.ToInt32(_rawData.GetBuffer, 0)
      End SyncLock
    End Get
    Set(value As Integer)
      SyncLock _locker
        _rawData.Position = 0
        _rawData.Write(BitConverter.GetBytes(value), 0, System.Runtime.InteropServices.Marshal.SizeOf(value))
      End SyncLock

    End Set
  End Property
  Public Property [Long] As Long
    Get
      SyncLock _locker
        If _rawData.Length = 4 AndAlso Me.IsError = True Then
          Return 0
        Else
          Return BitConverter.ToInt64(_rawData.GetBuffer, 0)

        End If
      End SyncLock
    End Get
    Set(value As Long)
      SyncLock _locker
        _rawData.Position = 0
        _rawData.Write(BitConverter.GetBytes(value), 0, System.Runtime.InteropServices.Marshal.SizeOf(value))
      End SyncLock
    End Set
  End Property
  Public Property [ULong] As UInt64
    Get
      If _rawData.Length = 4 AndAlso Me.IsError = True Then
        Return 0
      Else
        Return BitConverter.ToUInt64(_rawData.GetBuffer, 0)

      End If

    End Get
    Set(value As UInt64)

      _rawData.Position = 0
      _rawData.Write(BitConverter.GetBytes(value), 0, System.Runtime.InteropServices.Marshal.SizeOf(value))

    End Set
  End Property


  Public Property [UInteger] As UInteger
    Get
      SyncLock _locker
        Return BitConverter.ToUInt32(_rawData.GetBuffer, 0)
      End SyncLock
    End Get
    Set(value As UInteger)
      SyncLock _locker
        _rawData.Position = 0
        _rawData.Write(BitConverter.GetBytes(value), 0, System.Runtime.InteropServices.Marshal.SizeOf(value))
      End SyncLock
    End Set
  End Property


  Public Property [Single] As Single
    Get
      SyncLock _locker
        If _rawData.Length = 4 AndAlso Me.IsError = True Then
          Return 0
        Else

          Return BitConverter.ToSingle(_rawData.GetBuffer, 0)

        End If
      End SyncLock
    End Get
    Set(value As Single)
      SyncLock _locker
        _rawData.Position = 0
        _rawData.Write(BitConverter.GetBytes(value), 0, System.Runtime.InteropServices.Marshal.SizeOf(value))
      End SyncLock
    End Set
  End Property

  Public Property [Double] As Double
    Get
      SyncLock _locker
        If _rawData.Length = 4 AndAlso Me.IsError = True Then
          Return 0
        Else

          Return BitConverter.ToDouble(_rawData.GetBuffer, 0)

        End If
      End SyncLock
    End Get
    Set(value As Double)
      SyncLock _locker
        _rawData.Position = 0
        _rawData.Write(BitConverter.GetBytes(value), 0, System.Runtime.InteropServices.Marshal.SizeOf(value))
      End SyncLock
    End Set
  End Property

  Public Property [Boolean] As Boolean
    Get
      SyncLock _locker
        If _rawData.Length = 4 AndAlso Me.IsError = True Then
          Return False
        Else
          ' Any non-zero byte reads as True.
          Return CBool(_rawData.GetBuffer()(0))
        End If
      End SyncLock
    End Get
    Set(value As Boolean)

      If value = True Then
        _rawData.GetBuffer()(0) = 1
      Else
        _rawData.GetBuffer()(0) = 0
      End If

    End Set
  End Property


  Public Property [Date] As Date
    Get
      Return SysTime
    End Get
    Set(value As Date)
      SysTime = value
    End Set
  End Property

  Public Property SysTime As Date
    Get
      SyncLock _locker
        If _rawData.Length = 4 AndAlso Me.IsError = True Then
          Return New Date(0)
        End If

        ' Tick counts outside the Date range return New Date(0) instead of throwing, the same
        ' default used for errors.
        If Me.Long > Date.MaxValue.Ticks Then Return New Date(0)
        If Me.Long < Date.MinValue.Ticks Then Return New Date(0)
        Return New Date(Me.Long)
      End SyncLock
    End Get
    Set(value As Date)
      ' Date.MinValue is replaced by the FILETIME epoch, so an unset date is stored as that
      ' epoch's tick count rather than as 0.
      If value = Date.MinValue Then value = Date.FromFileTimeUtc(0)
      SyncLock _locker
        _rawData.Position = 0
        _rawData.Write(BitConverter.GetBytes(value.Ticks), 0, System.Runtime.InteropServices.Marshal.SizeOf(value.Ticks))
      End SyncLock
    End Set
  End Property

  Public Property [String] As String
    Get
      ' Only the PT_UNICODE and PT_STRING8 core types are decoded; other types, errors and empty
      ' streams return an empty string rather than Nothing.
      If Not PropTag.CoreType = Enums.PROP_TYPE.PT_UNICODE AndAlso Not PropTag.CoreType = Enums.PROP_TYPE.PT_STRING8 Then
        Return ""
      End If

      SyncLock _locker
        _rawData.Position = 0
        If _rawData.Length = 4 AndAlso Me.IsError = True Then
          Return ""
        End If

        If _rawData.Length = 0 Then Return ""
        ' The reader is not disposed, because disposing a BinaryReader by default closes its
        ' stream, which here is _rawData.
        Dim rdr = New BinaryReader(_rawData)

        Return rdr.ReadString

      End SyncLock
    End Get
    Set(value As String)
      SyncLock _locker
        _rawData.Position = 0
        Dim rdr = New BinaryWriter(_rawData)
        ' Writes the length-prefixed UTF-8 form starting at offset 0.
        rdr.Write(value)
      End SyncLock

    End Set
  End Property


  Public ReadOnly Property BytesAsGuidArray As Guid()
    Get
      ' Example: a 48-byte stream yields three GUIDs taken from consecutive 16-byte blocks
      ' starting at offset 0.
      If Me.PropTag.IsMultiValued = False AndAlso _rawData.Length Mod 16 <> 0 Then Return Nothing

      Dim outArray(_rawData.Length \ 16 - 1) As Guid
      SyncLock _locker
        _rawData.Position = 0
        Dim rdr = New BinaryReader(_rawData)
        For i As Integer = 0 To outArray.Length - 1
          outArray(i) = New Guid(rdr.ReadBytes(16))
        Next

      End SyncLock

      Return outArray

    End Get
  End Property

  Public Property Bytes As Byte()
    Get
      SyncLock _locker
        If _rawData.Length = 4 AndAlso Me.IsError = True Then
          Return New Byte() {}
        End If

        ' String types return the decoded text re-encoded as UTF-8 or UTF-16, without the stream's
        ' length prefix; other types return a copy of the stream's bytes up to Length.
        If PropTag.Type = Enums.PROP_TYPE.PT_STRING8 Then Return Encoding.UTF8.GetBytes([String])
        If PropTag.Type = Enums.PROP_TYPE.PT_UNICODE Then Return Encoding.Unicode.GetBytes([String])
        Return _rawData.ToArray

      End SyncLock
    End Get
    Set(value As Byte())
      SyncLock _locker
        _rawData.Position = 0
        ' Nothing empties the value. Otherwise the bytes are written and Length is set to match,
        ' so unlike the scalar setters no earlier bytes remain past the new data.
        If value Is Nothing Then

          _rawData.SetLength(0)
          Exit Property
        End If
        _rawData.Write(value, 0, value.Length)
        _rawData.SetLength(value.Length)

      End SyncLock

    End Set
  End Property


  Public ReadOnly Property AsGuid As Guid
    Get

      SyncLock _locker

        ' Reads the first 16 bytes; shorter streams give Guid.Empty.
        If _rawData.Length >= 16 Then
          _rawData.Position = 0
          Dim g(15) As Byte
          _rawData.Read(g, 0, 16)
          Return New Guid(g)
        ElseIf _rawData.Length < 16 Then
          Return Guid.Empty
        Else
          Return New Guid(Bytes)
        End If
      End SyncLock
    End Get

  End Property

  Public ReadOnly Property AsHexString As String
    Get
      ' Example: the bytes 0A FF give "0AFF".
      Return BitConverter.ToString(Bytes).Replace("-", "")
    End Get
  End Property

  Public ReadOnly Property AsAnsiString As String
    Get
      ' Encoding.Default is the system's default code page on .NET Framework and UTF-8 on .NET
      ' Core, so the result depends on the runtime.
      Return Encoding.Default.GetString(Bytes)
    End Get
  End Property

  Public ReadOnly Property AsUTF8String As String
    Get
      Return Encoding.UTF8.GetString(Bytes)
    End Get
  End Property

  Public ReadOnly Property AsUnicodeString As String
    Get
      Return Encoding.Unicode.GetString(Bytes)
    End Get
  End Property


  Public ReadOnly Property AsEntryID As EntryID
    Get

      If _rawData.Length = 4 AndAlso Me.IsError = True Then Return Nothing
      ' Values shorter than 24 bytes are not parsed and return Nothing.
      If Bytes.Length < 24 Then Return Nothing
      Return EntryID.FromBytes(Bytes)

    End Get
  End Property


  Public Property [GUID] As Guid
    Get

      ' Unlike AsGuid, this copies straight from the backing buffer with BlockCopy and does not
      ' move the stream position.
      If _rawData.Length < 16 Then Return Guid.Empty

      Dim b(15) As Byte

      SyncLock _locker
        Buffer.BlockCopy(_rawData.GetBuffer, 0, b, 0, 16)

      End SyncLock
      Return New Guid(b)
    End Get
    Set(value As Guid)
      SyncLock _locker
        _rawData.Position = 0
        _rawData.Write(value.ToByteArray, 0, 16)
      End SyncLock
    End Set
  End Property

  Public Property [ShortArray] As Int16()
    Get
      ' Array getters return Nothing when the tag is not multi-valued, when the value is this
      ' particular MAPI error code, or when the stream is empty; the element count comes from
      ' Me.Integer.
      If Me.PropTag.IsMultiValued = False Then Return Nothing
      If Me.IsError = True AndAlso Me.MapiError = -2147221233 Then Return Nothing
      SyncLock _locker
        If _rawData.Length = 0 Then Return Nothing
        Dim outBytes(Me.Integer - 1) As Short

        ' The buffer is pinned so its address stays fixed while Marshal.Copy reads the elements
        ' after the 4-byte count, and the handle is freed right after. For a count of 3, bytes 4
        ' to 9 become three shorts.
        Dim rawhndle As GCHandle = GCHandle.Alloc(_rawData.GetBuffer, GCHandleType.Pinned)


        Marshal.Copy(rawhndle.AddrOfPinnedObject + 4, outBytes, 0, outBytes.Length)


        rawhndle.Free()

        Return outBytes


      End SyncLock
    End Get
    Set(value As Int16())
      SyncLock _locker

        ' The length is set before GetBuffer is called, because a new capacity replaces the
        ' backing array. The layout is a 4-byte count followed by the elements, so 3 shorts need
        ' 3 * 2 + 4 = 10 bytes.
        _rawData.SetLength(value.Length * 2 + 4)

        Dim rawHndl = GCHandle.Alloc(_rawData.GetBuffer, GCHandleType.Pinned)

        Dim hndlPtr = rawHndl.AddrOfPinnedObject

        Marshal.WriteInt32(hndlPtr, value.Length)
        Marshal.Copy(value, 0, hndlPtr + 4, value.Length)
        rawHndl.Free()
      End SyncLock
    End Set
  End Property

  Public Property [IntegerArray] As Integer()
    Get
      If Me.PropTag.IsMultiValued = False Then Return Nothing
      If Me.IsError = True AndAlso Me.MapiError = -2147221233 Then Return Nothing
      SyncLock _locker
        If _rawData.Length = 0 Then Return Nothing
        ' Same pinned copy as ShortArray, at 4 bytes per element.
        Dim outBytes(Me.Integer - 1) As Integer

        Dim rawhndle As GCHandle = GCHandle.Alloc(_rawData.GetBuffer, GCHandleType.Pinned)


        Marshal.Copy(rawhndle.AddrOfPinnedObject + 4, outBytes, 0, outBytes.Length)


        rawhndle.Free()

        Return outBytes


      End SyncLock
    End Get
    Set(value As Integer())
      SyncLock _locker

        ' As in ShortArray, the length is set before GetBuffer; 2 integers need 2 * 4 + 4 = 12
        ' bytes, with the count at offset 0 and the values from offset 4.
        _rawData.SetLength(value.Length * 4 + 4)

        Dim rawHndl = GCHandle.Alloc(_rawData.GetBuffer, GCHandleType.Pinned)

        Dim hndlPtr = rawHndl.AddrOfPinnedObject

        Marshal.WriteInt32(hndlPtr, value.Length)
        Marshal.Copy(value, 0, hndlPtr + 4, value.Length)
        rawHndl.Free()
      End SyncLock
    End Set
  End Property

  Public Property [LongArray] As Long()
    Get
      If Me.PropTag.IsMultiValued = False Then Return Nothing
      If Me.IsError = True AndAlso Me.MapiError = -2147221233 Then Return Nothing
      SyncLock _locker

        If _rawData.Length = 0 Then Return Nothing
        Dim outBytes(Me.Integer - 1) As Long

        Dim rawhndle As GCHandle = GCHandle.Alloc(_rawData.GetBuffer, GCHandleType.Pinned)


        Marshal.Copy(rawhndle.AddrOfPinnedObject + 4, outBytes, 0, outBytes.Length)


        rawhndle.Free()

        Return outBytes

      End SyncLock
    End Get
    Set(value As Long())
      SyncLock _locker

        ' Longs take 8 bytes each, so 3 values need 3 * 8 + 4 = 28 bytes.
        _rawData.SetLength(value.Length * 8 + 4)

        Dim rawHndl = GCHandle.Alloc(_rawData.GetBuffer, GCHandleType.Pinned)

        Dim hndlPtr = rawHndl.AddrOfPinnedObject

        Marshal.WriteInt32(hndlPtr, value.Length)
        Marshal.Copy(value, 0, hndlPtr + 4, value.Length)
        rawHndl.Free()
      End SyncLock

    End Set
  End Property

  Public Property [SingleArray] As Single()
    Get
      If Me.PropTag.IsMultiValued = False Then Return Nothing
      If Me.IsError = True AndAlso Me.MapiError = -2147221233 Then Return Nothing
      SyncLock _locker
        If _rawData.Length = 0 Then Return Nothing
        Dim outBytes(Me.Integer - 1) As Single

        Dim rawhndle As GCHandle = GCHandle.Alloc(_rawData.GetBuffer, GCHandleType.Pinned)


        Marshal.Copy(rawhndle.AddrOfPinnedObject + 4, outBytes, 0, outBytes.Length)


        rawhndle.Free()

        Return outBytes


      End SyncLock
    End Get
    Set(value As Single())
      SyncLock _locker

        _rawData.SetLength(value.Length * Marshal.SizeOf(GetType(Single)) + 4)

        Dim rawHndl = GCHandle.Alloc(_rawData.GetBuffer, GCHandleType.Pinned)

        Dim hndlPtr = rawHndl.AddrOfPinnedObject

        Marshal.WriteInt32(hndlPtr, value.Length)
        Marshal.Copy(value, 0, hndlPtr + 4, value.Length)
        rawHndl.Free()
      End SyncLock
    End Set
  End Property
  Public Property [DoubleArray] As Double()
    Get
      If Me.PropTag.IsMultiValued = False Then Return Nothing
      If Me.IsError = True AndAlso Me.MapiError = -2147221233 Then Return Nothing
      SyncLock _locker
        If _rawData.Length = 0 Then Return Nothing
        Dim outBytes(Me.Integer - 1) As Double

        Dim rawhndle As GCHandle = GCHandle.Alloc(_rawData.GetBuffer, GCHandleType.Pinned)


        Marshal.Copy(rawhndle.AddrOfPinnedObject + 4, outBytes, 0, outBytes.Length)


        rawhndle.Free()

        Return outBytes


      End SyncLock
    End Get
    Set(value As Double())
      SyncLock _locker

        _rawData.SetLength(value.Length * Marshal.SizeOf(GetType(Double)) + 4)

        Dim rawHndl = GCHandle.Alloc(_rawData.GetBuffer, GCHandleType.Pinned)

        Dim hndlPtr = rawHndl.AddrOfPinnedObject

        Marshal.WriteInt32(hndlPtr, value.Length)
        Marshal.Copy(value, 0, hndlPtr + 4, value.Length)
        rawHndl.Free()
      End SyncLock
    End Set
  End Property

  Public Property [DateArray] As Date()
    Get
      If PropTag.IsMultiValued = False Then Return Nothing
      If Me.IsError = True AndAlso Me.MapiError = -2147221233 Then Return Nothing
      ' Only the PT_SYSTIME core type is decoded here; other multi-valued types return Nothing.
      If PropTag.CoreType <> Enums.PROP_TYPE.PT_SYSTIME Then Return Nothing
      SyncLock _locker

        If _rawData.Length = 0 Then Return Nothing
        ' Dates are copied out as raw tick counts and then converted one by one.
        Dim outBytes(Me.Integer - 1) As Long

        Dim rawhndle As GCHandle = GCHandle.Alloc(_rawData.GetBuffer, GCHandleType.Pinned)


        Marshal.Copy(rawhndle.AddrOfPinnedObject + 4, outBytes, 0, outBytes.Length)


        rawhndle.Free()
        Dim out As New List(Of Date)(outBytes.Length)
        For Each b As Long In outBytes
          out.Add(New Date(b))

        Next

        Return out.ToArray

      End SyncLock
    End Get
    Set(value As Date())
      SyncLock _locker

        _rawData.SetLength(value.Length * Marshal.SizeOf(GetType(Long)) + 4)

        Dim rawHndl = GCHandle.Alloc(_rawData.GetBuffer, GCHandleType.Pinned)

        Dim hndlPtr = rawHndl.AddrOfPinnedObject

        Marshal.WriteInt32(hndlPtr, value.Length)
        ' Dates are turned into ticks first because Marshal.Copy copies arrays of primitive types
        ' only.
        Marshal.Copy((From d As Date In value Select d.Ticks).ToArray, 0, hndlPtr + 4, value.Length)
        rawHndl.Free()
      End SyncLock
    End Set
  End Property

  Public Property [BinaryArray]() As Byte()()
    Get
      If PropTag.IsMultiValued = False Then Return Nothing
      If Me.IsError = True AndAlso Me.MapiError = -2147221233 Then Return Nothing
      If PropTag.CoreType <> Enums.PROP_TYPE.PT_BINARY Then Return Nothing
      SyncLock _locker
        If _rawData.Length = 0 Then Return Nothing
        _rawData.Position = 0
        ' Walks length-prefixed entries after the 4-byte count. Example: a count of 2, then a
        ' length of 3 and 3 bytes, then a length of 1 and 1 byte; the entries' data start at
        ' offsets 8 and 15.
        Dim arr(Me.Integer - 1)() As Byte
        Dim lastPosition As Long = 0
        Dim readPosition = 4
        Dim numEntries = Me.Integer

        For count As Integer = 0 To numEntries - 1
          lastPosition = BitConverter.ToInt32(_rawData.GetBuffer, readPosition)
          readPosition += 4
          ReDim arr(count)(lastPosition - 1)
          Buffer.BlockCopy(_rawData.GetBuffer, readPosition, arr(count), 0, lastPosition)
          readPosition += lastPosition
        Next

        Return arr.ToArray

      End SyncLock
    End Get
    Set(value As Byte()())
      SyncLock _locker
        If value Is Nothing Then
          _rawData.Position = 0
          _rawData.SetLength(0)
        Else
          Dim rdr = New BinaryWriter(_rawData)
          For Each x In value
            ' Capacity grows by the payload size plus 4 for the count. The per-entry length
            ' prefixes are not counted, but the writer extends the stream as needed.
            _rawData.Capacity += x.Length
          Next
          _rawData.Capacity += 4

          _rawData.Position = 0
          rdr.Write(value.Length)
          For Each array In value
            rdr.Write(array.Length)
            rdr.Write(array)
          Next
        End If

      End SyncLock
    End Set
  End Property

  Public Property [StringArray]() As String()
    Get
      If PropTag.IsMultiValued = False Then Return Nothing
      If Me.IsError = True AndAlso Me.MapiError = -2147221233 Then Return Nothing

      SyncLock _locker
        If _rawData.Length = 0 Then Return Nothing
        _rawData.Position = 0
        Dim rdr = New BinaryReader(_rawData)
        ' Count first, then each string through ReadString; the "<<NULL>>" marker written by the
        ' setter becomes Nothing again.
        Dim outString(rdr.ReadInt32 - 1) As String
        For i As Integer = 0 To outString.Length - 1

          outString(i) = rdr.ReadString

          If outString(i) = "<<NULL>>" Then outString(i) = Nothing
        Next

        Return outString
      End SyncLock
    End Get
    Set(value As String())
      SyncLock _locker
        ' Nothing entries are written as the "<<NULL>>" marker so they survive the length-prefixed
        ' format and StringArray can restore them.
        Dim writeStream = New BinaryWriter(_rawData)
        writeStream.Write(value.Length)
        For Each s As String In value
          If s Is Nothing Then
            writeStream.Write("<<NULL>>")
          Else
            writeStream.Write(s)
          End If
        Next

      End SyncLock
    End Set
  End Property

  Public Property [GuidArray]() As Guid()
    Get

      If PropTag.IsMultiValued = False Then Return Nothing
      If PropTag.CoreType <> Enums.PROP_TYPE.PT_CLSID Then Return Nothing
      If Me.IsError = True AndAlso Me.MapiError = -2147221233 Then Return Nothing

      SyncLock _locker
        If _rawData.Length = 0 Then Return Nothing
        _rawData.Position = 0
        Dim rdr = New BinaryReader(_rawData)
        ' Count first, then one 16-byte block for each GUID.
        Dim outString(rdr.ReadInt32 - 1) As Guid
        For i As Integer = 0 To outString.Length - 1

          outString(i) = New Guid(rdr.ReadBytes(16))

        Next

        Return outString
      End SyncLock
    End Get
    Set(value As Guid())
      SyncLock _locker
        _rawData.Position = 0
        Dim writeStream = New BinaryWriter(_rawData)
        writeStream.Write(value.Length)
        For Each s As Guid In value
          writeStream.Write(s.ToByteArray, 0, 16)
        Next

      End SyncLock
    End Set
  End Property

  Public ReadOnly Property HRException As Exception
    Get
      ' Treats the first 4 bytes as an HRESULT and lets the runtime map it to an exception type.
      Return Marshal.GetExceptionForHR(Me.Integer)
    End Get
  End Property

  ''' <summary>
  ''' Gets or sets the <see cref="System.StringComparison" /> setting to use when using <see cref="Equals" /> to
  ''' compare <see cref="PropValue" /> instances.
  ''' <para>Default: <see cref="System.StringComparison.Ordinal" /></para>
  ''' </summary>
  ''' <value>A member of the <see cref="System.StringComparison" /> enumeration.</value>
  ''' <returns>A member of the <see cref="System.StringComparison" /> enumeration</returns>
  Public Property EqualityCompareAs As StringComparison = StringComparison.Ordinal

  Public Shared Widening Operator CType(value As IntPtr) As PropValue
    ' Reads a native SPropValue at the pointer and decodes it through the SPropValue constructor.
    Dim prop As Structs.SPropValue = CType(value, Structs.SPropValue)
    Return New PropValue(prop)
  End Operator

  Public Shared Widening Operator CType(value As Object()) As PropValue
    ' Accepts only a two-element array of tag and value. The first element may be a Tags value, an
    ' enum backed by Integer or UInteger, a UInteger or a PropTag; anything else returns Nothing.
    If value Is Nothing Then
      Return Nothing
    ElseIf value.Length <> 2 Then
      Return Nothing
    ElseIf TypeOf value(0) Is Tags Then
      Return Factory(CType(value(0), Tags), value(1))
    ElseIf TypeOf value(0) Is [Enum] AndAlso value(0).GetType.GetEnumUnderlyingType = GetType(UInteger) Then
      Return Factory(CType(value(0), Tags), value(1))
    ElseIf TypeOf value(0) Is [Enum] AndAlso value(0).GetType.GetEnumUnderlyingType = GetType(Integer) Then
      Return Factory(CType(value(0), Tags), value(1))
    ElseIf TypeOf value(0) Is UInteger Then
      Return Factory(CType(value(0), Tags), value(1))
    ElseIf TypeOf value(0) Is Structs.PropTag Then
      Return Factory(CType(value(0), Structs.PropTag).Prop, value(1))
    Else
      Return Nothing
    End If
  End Operator

  Public Overrides Function ToString() As String
    Return String.Format("Wrappers.PropValue: PropTag={0}; Value={1}", PropTag, Value)
  End Function

  Public Function ToMapiBuffer(rootBuffer As IntPtr) As IntPtr
    Dim prop As Structs.SPropValue
    Dim result As IntPtr
    SyncLock _locker
      ' The conversion is applied to Value, the CLR object, not to this PropValue; the lock holds
      ' the stream steady while Value is read.
      prop = CType(Value, Structs.SPropValue)
    End SyncLock
    ' Memory is requested against rootBuffer, so this allocation belongs with that root buffer and
    ' not with this instance.
    Unmanaged.__.MapiAllocateMore(Structs.SPropValue.SizeOf, rootBuffer, result)
    Marshal.StructureToPtr(prop, result, False)
    Return result
  End Function

  Public Sub WriteToBuffer(buffer As IntPtr, bufferOffset As Integer, Optional NoFinalizer As Boolean = False)
    _rootBuffer = buffer
    Dim prop As Structs.SPropValue
    SyncLock _locker
      ' The native form is built under the lock, then written as an SPropValue: the tag at +0, a
      ' zeroed padding field at +4 and the value union at +8.
      prop = CType(Me, Structs.SPropValue)
    End SyncLock
    Marshal.WriteInt32(buffer + bufferOffset, CInt(prop.PropTag))
    Marshal.WriteInt32(buffer + bufferOffset + 4, 0)
    ' An empty union payload is written as zeros so the slot holds no leftover memory.
    If prop.Value._structData.Length = 0 Then
      Marshal.Copy(New Byte(Structs.SPropValue.SizeOf - 1) {}, 0, buffer + bufferOffset + 8, Structs.PropValueUnion.SizeOf)
    Else
      Marshal.Copy(prop.Value._structData, 0, buffer + bufferOffset + 8, Structs.PropValueUnion.SizeOf)
    End If
    If NoFinalizer Then Me.NoFinalizer()
  End Sub

  Public Sub WriteToBuffer(buffer As IntPtr)
    _rootBuffer = buffer
    Dim prop As Structs.SPropValue
    SyncLock _locker
      prop = CType(Me, Structs.SPropValue)
    End SyncLock
    Marshal.WriteInt32(buffer, CInt(prop.PropTag))
    Marshal.WriteInt32(buffer, 4, 0)
    If prop.Value._structData.Length = 0 Then
      Marshal.Copy(New Byte(Structs.PropValueUnion.SizeOf - 1) {}, 0, buffer + 8, Structs.PropValueUnion.SizeOf)
    Else
      Marshal.Copy(prop.Value._structData, 0, buffer + 8, Structs.PropValueUnion.SizeOf)
    End If
  End Sub

  Public Shared Narrowing Operator CType(value As PropValue) As IntPtr
    ' Allocates a new buffer on each conversion and stores it in _rootBuffer, replacing any
    ' earlier pointer; FreeMapiBuffer uses that field to release it.
    Unmanaged.__.MapiAllocateBuffer(Structs.SPropValue.SizeOf, value._rootBuffer)
    Debug.WriteLine(String.Format("Converted Wrappers.PropValue to MapiBuffer with handle={0:X}: {1}", value._rootBuffer, value.PropTag))
    Dim prop As Structs.SPropValue = CType(value, Structs.SPropValue)
    Marshal.WriteInt32(value._rootBuffer, CInt(prop.PropTag))
    Marshal.WriteInt32(value._rootBuffer, 4, 0)
    If prop.Value._structData.Length = 0 Then
      StructuredStorage.API.ZeroMemory(value._rootBuffer + 8, CUInt(Structs.PropValueUnion.SizeOf))
    Else
      Marshal.Copy(prop.Value._structData, 0, value._rootBuffer + 8, Structs.PropValueUnion.SizeOf)
    End If
    Return value._rootBuffer
  End Operator

  Public Shared ReadOnly Property SizeOf As Integer
    Get
      Return 8 + Structs.SPropValue.SizeOf
    End Get
  End Property

  Public Shared Widening Operator CType(value As KeyValuePair(Of Tags, Object)) As PropValue
    ' Lets a KeyValuePair, or a (Tags, Object) tuple below, convert implicitly through Factory.
    Return Factory(value.Key, value.Value)
  End Operator

  Public Shared Widening Operator CType(value As (Tags, Object)) As PropValue
    Return Factory(value.Item1, value.Item2)
  End Operator

  Public Shared Operator =(a As PropValue, b As PropValue) As Boolean
    ' Two Nothing operands are equal and a single Nothing is unequal. After that the CLR values
    ' are compared, and different tag types are unequal even when the bytes match.
    If a Is Nothing AndAlso b Is Nothing Then
      Return True
    ElseIf a Is Nothing AndAlso b IsNot Nothing Then
      Return False
    ElseIf a IsNot Nothing AndAlso b Is Nothing Then
      Return False
    End If

    Dim aValue As Object = a.Value
    Dim bValue As Object = b.Value
    If aValue Is Nothing AndAlso bValue IsNot Nothing Then Return False
    If bValue Is Nothing AndAlso aValue IsNot Nothing Then Return False
    If aValue Is Nothing AndAlso bValue Is Nothing Then Return True
    If a.PropTag.Type <> b.PropTag.Type Then Return False

    ' Multi-valued values are compared element by element after their lengths are checked; core
    ' types with no case compare as unequal.
    If a.PropTag.IsMultiValued Then
      Select Case a.PropTag.CoreType
        Case Enums.PROP_TYPE.PT_BINARY
          Dim aArrays = CType(aValue, Byte()())
          Dim bArrays = CType(bValue, Byte()())
          If aArrays.Length <> bArrays.Length Then Return False
          For i As Integer = 0 To aArrays.Length - 1
            If aArrays(i) Is Nothing AndAlso bArrays(i) IsNot Nothing Then Return False
            If bArrays(i) Is Nothing AndAlso aArrays(i) IsNot Nothing Then Return False
            If aArrays(i) IsNot Nothing AndAlso bArrays(i) IsNot Nothing Then
              Dim aBytes = aArrays(i)
              Dim bBytes = bArrays(i)
              If aBytes.Length <> bBytes.Length Then Return False
              For j As Integer = 0 To aBytes.Length - 1
                If aBytes(j) <> bBytes(j) Then Return False
              Next
            End If
          Next
          Return True
        Case Enums.PROP_TYPE.PT_CLSID
          Dim aGuids = CType(aValue, Guid())
          Dim bGuids = CType(bValue, Guid())
          If aGuids.Length <> bGuids.Length Then Return False
          For i As Integer = 0 To aGuids.Length - 1
            If aGuids(i) <> bGuids(i) Then Return False
          Next
          Return True
        Case Enums.PROP_TYPE.PT_DOUBLE
          Dim aDoubles = CType(aValue, Double())
          Dim bDoubles = CType(bValue, Double())
          If aDoubles.Length <> bDoubles.Length Then Return False
          For i As Integer = 0 To aDoubles.Length - 1
            If aDoubles(i) <> bDoubles(i) Then Return False
          Next
          Return True
        Case Enums.PROP_TYPE.PT_FLOAT
          Dim aSingles = CType(aValue, Single())
          Dim bSingles = CType(bValue, Single())
          If aSingles.Length <> bSingles.Length Then Return False
          For i As Integer = 0 To aSingles.Length - 1
            If aSingles(i) <> bSingles(i) Then Return False
          Next
          Return True
        Case Enums.PROP_TYPE.PT_I2
          Dim aShorts = CType(aValue, Short())
          Dim bShorts = CType(bValue, Short())
          If aShorts.Length <> bShorts.Length Then Return False
          For i As Integer = 0 To aShorts.Length - 1
            If aShorts(i) <> bShorts(i) Then Return False
          Next
          Return True
        Case Enums.PROP_TYPE.PT_LONG
          Dim aIntegers = CType(aValue, Integer())
          Dim bIntegers = CType(bValue, Integer())
          If aIntegers.Length <> bIntegers.Length Then Return False
          For i As Integer = 0 To aIntegers.Length - 1
            If aIntegers(i) <> bIntegers(i) Then Return False
          Next
          Return True
        Case Enums.PROP_TYPE.PT_I8
          Dim aLongs = CType(aValue, Long())
          Dim bLongs = CType(bValue, Long())
          If aLongs.Length <> bLongs.Length Then Return False
          For i As Integer = 0 To aLongs.Length - 1
            If aLongs(i) <> bLongs(i) Then Return False
          Next
          Return True
        Case Enums.PROP_TYPE.PT_STRING8, Enums.PROP_TYPE.PT_UNICODE
          Dim aStrings = CType(aValue, String())
          Dim bStrings = CType(bValue, String())
          If aStrings.Length <> bStrings.Length Then Return False
          For i As Integer = 0 To aStrings.Length - 1
            If aStrings(i) <> bStrings(i) Then Return False
          Next
          Return True
        Case Enums.PROP_TYPE.PT_SYSTIME
          Dim aDates = CType(aValue, Date())
          Dim bDates = CType(bValue, Date())
          If aDates.Length <> bDates.Length Then Return False
          For i As Integer = 0 To aDates.Length - 1
            If aDates(i) <> bDates(i) Then Return False
          Next
          Return True
        Case Else
          Return False
      End Select
    End If

    Select Case a.PropTag.CoreType
      Case Enums.PROP_TYPE.PT_BINARY
        Dim aBytes = CType(aValue, Byte())
        Dim bBytes = CType(bValue, Byte())
        If aBytes.Length <> bBytes.Length Then Return False
        For i As Integer = 0 To aBytes.Length - 1
          If aBytes(i) <> bBytes(i) Then Return False
        Next
        Return True
      Case Enums.PROP_TYPE.PT_STRING8
        ' Single strings use the left operand's EqualityCompareAs, so the result can change with
        ' operand order.
        Return aValue.ToString.Equals(bValue.ToString, a.EqualityCompareAs)
      Case Enums.PROP_TYPE.PT_UNICODE
        Return aValue.ToString.Equals(bValue.ToString, a.EqualityCompareAs)
    End Select
    ' Remaining scalars fall back to late-bound Object equality, so two PT_LONG values holding 5
    ' compare equal.
    Return aValue = bValue
  End Operator

  Public Shared Operator <>(a As PropValue, b As PropValue) As Boolean
    Return Not (a = b)
  End Operator

  Public Shared Function Factory(tag As Tags, value As Object) As PropValue
    Dim result As New PropValue
    ' Builds a value from a CLR object by setting the tag and routing the value through the typed
    ' setter for its core type, so the stream ends up in the layout the getters read.
    result._propTag = tag
    ' An HResult value marks the result as an error even when the tag type is not PT_ERROR.
    result._isError = TypeOf value Is Structs.HResult OrElse result.PropTag.Type = Enums.PROP_TYPE.PT_ERROR

    If result._propTag.IsMultiValued Then
      ' HResult values go to the error constructor, which stores the code and keeps the HResult.
      If TypeOf value Is Structs.HResult Then
        Return New PropValue(tag, CType(value, Structs.HResult))
      End If

      Select Case result._propTag.CoreType
        Case Enums.PROP_TYPE.PT_I2
          result.ShortArray = CType(value, Short())
        Case Enums.PROP_TYPE.PT_LONG
          result.IntegerArray = CType(value, Integer())
        Case Enums.PROP_TYPE.PT_I8
          result.LongArray = CType(value, Long())
        Case Enums.PROP_TYPE.PT_FLOAT
          result.SingleArray = CType(value, Single())
        Case Enums.PROP_TYPE.PT_DOUBLE
          result.DoubleArray = CType(value, Double())
        Case Enums.PROP_TYPE.PT_BOOLEAN
          result.Boolean = CBool(value)
        Case Enums.PROP_TYPE.PT_STRING8, Enums.PROP_TYPE.PT_UNICODE
          ' A single string is accepted for a multi-valued string tag and stored as a one-element
          ' array.
          If TypeOf value Is String Then
            result.StringArray = New String() {CStr(value)}
          Else
            result.StringArray = CType(value, String())
          End If
        Case Enums.PROP_TYPE.PT_CLSID
          result.GuidArray = CType(value, Guid())
        Case Enums.PROP_TYPE.PT_BINARY
          result.BinaryArray = CType(value, Byte()())
        Case Enums.PROP_TYPE.PT_ERROR
          ' Error codes accept a UInteger, an Integer or exactly 4 bytes. Anything else is
          ' converted with CUInt, and a failed conversion is ignored, which leaves the stream
          ' empty.
          If TypeOf value Is UInteger Then
            result.UInteger = CUInt(value)
          ElseIf TypeOf value Is Integer Then
            result.Integer = CInt(value)
          ElseIf TypeOf value Is Byte() AndAlso CType(value, Byte()).Length = 4 Then
            result.Bytes = CType(value, Byte())
          Else
            Try
              result.Integer = CInt(CUInt(value))
            Catch ex As Exception
            End Try
          End If
      End Select
    Else
      If TypeOf value Is Structs.HResult Then
        Return New PropValue(tag, CType(value, Structs.HResult))
      End If

      Select Case result._propTag.CoreType
        Case Enums.PROP_TYPE.PT_ERROR
          result.UInteger = CUInt(value)
        Case Enums.PROP_TYPE.PT_ACTIONS
          result.RuleActions = CType(value, RuleAction())
        Case Enums.PROP_TYPE.PT_SRESTRICTION
          result.RuleCondition = CType(value, Mapi.NET.Wrappers.Restrictions.RestrictionBuilder)
        Case Enums.PROP_TYPE.PT_I2
          ' Values above the signed maximum go to the unsigned setter so their bits are kept:
          ' 40000 is stored as 9C40, reading back as -25536 through Short and 40000 through
          ' UShort.
          If value > Short.MaxValue Then
            result.UShort = CUShort(value)
          Else
            result.Short = CShort(value)
          End If
        Case Enums.PROP_TYPE.PT_LONG
          ' Example: 3000000000 exceeds Integer.MaxValue and is stored as a UInteger, so Integer
          ' then reads -1294967296.
          If value > Integer.MaxValue Then
            result.UInteger = CUInt(value)
          Else
            result.Integer = CInt(value)
          End If
        Case Enums.PROP_TYPE.PT_I8
          If value > Long.MaxValue Then
            result.ULong = CULng(value)
          Else
            result.Long = CLng(value)
          End If
        Case Enums.PROP_TYPE.PT_FLOAT
          result.Single = CSng(value)
        Case Enums.PROP_TYPE.PT_DOUBLE
          result.Double = CDbl(value)
        Case Enums.PROP_TYPE.PT_BOOLEAN
          result.Boolean = CBool(value)
        Case Enums.PROP_TYPE.PT_SYSTIME
          ' Dates go through SysTime, so Date.MinValue is stored as the FILETIME epoch.
          result.SysTime = CDate(value)
        Case Enums.PROP_TYPE.PT_STRING8, Enums.PROP_TYPE.PT_UNICODE
          result.String = CStr(value)
        Case Enums.PROP_TYPE.PT_CLSID
          result.GUID = CType(value, Guid)
        Case Enums.PROP_TYPE.PT_BINARY
          ' EntryID and IObjectBytes values are converted to their byte form; any other value must
          ' already be a Byte array.
          If TypeOf value Is EntryID Then
            result.Bytes = CType(value, EntryID).ToArray
          ElseIf TypeOf value Is IObjectBytes Then
            result.Bytes = CType(value, IObjectBytes).ToBytes
          Else
            result.Bytes = CType(value, Byte())
          End If
        Case Enums.PROP_TYPE.PT_UNSPECIFIED
          ' With no declared type, the value's runtime type picks the setter. The tests run in
          ' order, so Integer-backed enums are stored as Integer and UInteger-backed ones as
          ' UInteger; the tag type stays PT_UNSPECIFIED, and unsupported types throw.
          If TypeOf value Is Integer OrElse TypeOf value Is [Enum] AndAlso value.GetType.GetEnumUnderlyingType Is GetType(Integer) Then
            result.Integer = CInt(value)
          ElseIf TypeOf value Is UInteger OrElse TypeOf value Is [Enum] AndAlso value.GetType.GetEnumUnderlyingType Is GetType(UInteger) Then
            result.UInteger = CUInt(value)
          ElseIf TypeOf value Is String Then
            result.String = CStr(value)
          ElseIf TypeOf value Is Short Then
            result.Short = CShort(value)
          ElseIf TypeOf value Is UShort Then
            result.UShort = CUShort(value)
          ElseIf TypeOf value Is Long Then
            result.Long = CLng(value)
          ElseIf TypeOf value Is Guid Then
            result.GUID = CType(value, Guid)
          ElseIf TypeOf value Is Date Then
            result.SysTime = CDate(value)
          ElseIf TypeOf value Is Boolean Then
            result.Boolean = CBool(value)
          ElseIf TypeOf value Is Byte() Then
            result.Bytes = CType(value, Byte())
          ElseIf TypeOf value Is Short() Then
            result.ShortArray = CType(value, Short())
          ElseIf TypeOf value Is Integer() Then
            result.IntegerArray = CType(value, Integer())
          ElseIf TypeOf value Is Long() Then
            result.LongArray = CType(value, Long())
          ElseIf TypeOf value Is Byte()() Then
            result.BinaryArray = CType(value, Byte()())
          ElseIf TypeOf value Is Date() Then
            result.DateArray = CType(value, Date())
          ElseIf TypeOf value Is Double Then
            result.Double = CDbl(value)
          ElseIf TypeOf value Is Double() Then
            result.DoubleArray = CType(value, Double())
          ElseIf TypeOf value Is Guid() Then
            result.GuidArray = CType(value, Guid())
          ElseIf TypeOf value Is Single Then
            result.Single = CSng(value)
          ElseIf TypeOf value Is Single() Then
            result.SingleArray = CType(value, Single())
          ElseIf TypeOf value Is String() Then
            result.StringArray = CType(value, String())
          Else
            Throw New NotSupportedException("Cannot create type. The PropID type is PT_UNSPECIFIED and the value is not a core .NET type.  Unable to deteremine the value type to create")
          End If
      End Select
    End If

    Return result
  End Function


End Class
End Namespace
