' Defines nested operand classes of NumericOps that either hold a value (an array, a method, a
' native pointer, an enum) or pass reads and writes through to another IOperand (forwarding,
' fencing, pairing, field access, array element access). The pointer and enum holders keep the raw
' value together with a signed Int32Value or Int64Value node, sized to the process pointer width
' or the enum's underlying type. They rebuild that node whenever the value changes and send
' numeric conversions to it. Field writes travel from FieldAccessNode to the target node's
' SetField. ArrayElementNode then stores the modified struct box back into its array slot.
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Public Class NumericOps

    Partial Private NotInheritable Class ObjectFieldCopier
        Inherits IConvertibleValue

        ''' <summary>
        ''' Makes a field-by-field copy of the held value. It creates a fresh instance of the
        ''' runtime type and copies each instance field that GetFields returns for that type.
        ''' Reference-typed fields end up shared between the original and the copy. A Nothing inner
        ''' value yields a copier that also holds Nothing.
        ''' </summary>
        Public Overrides Function Clone() As IOperand
            Dim copy As ValueType = Nothing

            If _innerValue IsNot Nothing Then
                Dim valueType As Type = _innerValue.GetType()
                Dim fields As Reflection.FieldInfo() = valueType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
                ' The copy is held as a box, so FieldInfo.SetValue in the loop below mutates this
                ' same boxed object. That box is the one handed to the new copier.
                copy = Activator.CreateInstance(valueType)

                For i As Integer = 0 To fields.Length - 1
                    fields(i).SetValue(copy, fields(i).GetValue(_innerValue))
                Next
            End If

            ' The new copier is built around the populated box, not around the original inner
            ' value.
            Return New ObjectFieldCopier(copy)
        End Function

        Public Overrides Function GetValue() As Object
            Return _innerValue
        End Function

    End Class

    ''' <summary>
    ''' Wraps an array reference. Clone hands the same array instance to the new holder, so element
    ''' writes made through either holder are visible through both.
    ''' </summary>
    Private NotInheritable Class ArrayHolder
        Inherits IConvertibleValue

        Public Sub New(source As Array)
            _array = source
        End Sub

        Private _array As Array

        Public Overrides Function GetValue() As Object
            Return _array
        End Function

        Public Overrides Function Clone() As IOperand
            Return New ArrayHolder(_array)
        End Function

        Public Overrides Sub SetValue(value As Object)
            ' A non-array value makes CType throw. Nothing is accepted and makes HasValue return
            ' False.
            _array = CType(value, Array)
        End Sub

        Public Overrides Function HasValue() As Boolean
            Return _array IsNot Nothing
        End Function

    End Class

    Partial Private NotInheritable Class TypeFieldNode
        Inherits ValidatedNodeBase

        Private _type As Type
        Private _handle As IntPtr

    End Class

    ''' <summary>
    ''' Base for wrapper nodes whose IsValid is unconditionally True, whatever the state of the
    ''' wrapped operand.
    ''' </summary>
    Private MustInherit Class ValidatedNodeBase
        Inherits IConvertibleValue

        Public Overrides Function IsValid() As Boolean
            Return True
        End Function

    End Class

    Partial Private NotInheritable Class ForwardingNode
        Inherits ValidatedNodeBase

        ''' <summary>
        ''' Every shown member except IsValid goes straight to this node. Clone builds a new
        ''' forwarder around the same inner node, so clones alias one target.
        ''' </summary>
        Private _innerNode As IOperand

        Public Overrides Function GetValue() As Object
            Return _innerNode.GetValue()
        End Function

        Public Overrides Function Clone() As IOperand
            Return New ForwardingNode(_innerNode)
        End Function

        Public Overrides Sub SetValue(value As Object)
            _innerNode.SetValue(value)
        End Sub

        Public Overrides Function HasValue() As Boolean
            ' Only checks that an inner node exists, not whether that inner node itself has a
            ' value.
            Return _innerNode IsNot Nothing
        End Function

        Public Overrides Function GetValueType() As Type
            Return _innerNode.GetValueType()
        End Function

        Public Overrides Sub SetField(field As Reflection.FieldInfo, value As Object)
            _innerNode.SetField(field, value)
        End Sub

        Public Sub New(innerNode As IOperand)
            _innerNode = innerNode
        End Sub

    End Class

    ''' <summary>
    ''' Wraps a node and adds a full fence around data access. Reads fetch the value first and fence
    ''' afterwards; writes fence first and store afterwards. The fence keeps later memory operations
    ''' from moving ahead of a read and earlier ones from moving past a write. GetTypeCode, IsValid
    ''' and GetValueType pass through with no fence.
    ''' </summary>
    Private NotInheritable Class MemoryBarrierNode
        Inherits IConvertibleValue

        Private _guardedNode As IOperand

        Public Overrides Function GetValue() As Object
            Dim result As Object = _guardedNode.GetValue()
            Thread.MemoryBarrier()
            Return result
        End Function

        Public Overrides Function Clone() As IOperand
            ' Cloning is unsupported here, so code that clones operand trees must not reach this
            ' node.
            Throw New InvalidOperationException
        End Function

        Public Overrides Sub SetValue(value As Object)
            Thread.MemoryBarrier()
            _guardedNode.SetValue(value)
        End Sub

        Public Overrides Function HasValue() As Boolean
            Dim result As Boolean = _guardedNode.HasValue()
            Thread.MemoryBarrier()
            Return result
        End Function

        Public Overrides Function ToSByte() As SByte
            Dim result As SByte = _guardedNode.ToSByte()
            Thread.MemoryBarrier()
            Return result
        End Function

        Public Overrides Function GetTypeCode() As TypeCode
            Return _guardedNode.GetTypeCode()
        End Function

        Public Overrides Function ToUInt16() As UInt16
            Dim result As UInt16 = _guardedNode.ToUInt16()
            Thread.MemoryBarrier()
            Return result
        End Function

        Public Overrides Function IsValid() As Boolean
            Return _guardedNode.IsValid()
        End Function

        Public Overrides Function ToDouble() As Double
            Dim result As Double = _guardedNode.ToDouble()
            Thread.MemoryBarrier()
            Return result
        End Function

        Public Overrides Function ToInt16() As Int16
            Dim result As Int16 = _guardedNode.ToInt16()
            Thread.MemoryBarrier()
            Return result
        End Function

        Public Overrides Function ToIntBox() As IConvertibleValue
            ' Returns itself rather than the guarded node's box, so integer conversions made
            ' through the box stay fenced.
            Return Me
        End Function

        Public Overrides Function ToUInt32() As UInt32
            Dim result As UInt32 = _guardedNode.ToUInt32()
            Thread.MemoryBarrier()
            Return result
        End Function

        Public Overrides Function ToByte() As Byte
            Dim result As Byte = _guardedNode.ToByte()
            Thread.MemoryBarrier()
            Return result
        End Function

        Public Overrides Function ToSingle() As Single
            Dim result As Single = _guardedNode.ToSingle()
            Thread.MemoryBarrier()
            Return result
        End Function

        Public Overrides Function GetValueType() As Type
            Return _guardedNode.GetValueType()
        End Function

        Public Overrides Function ToInt64() As Int64
            Dim result As Int64 = _guardedNode.ToInt64()
            Thread.MemoryBarrier()
            Return result
        End Function

        Public Overrides Function ToInt32() As Integer
            Dim result As Integer = _guardedNode.ToInt32()
            Thread.MemoryBarrier()
            Return result
        End Function

        Public Overrides Function ToUInt64() As UInt64
            Dim result As UInt64 = _guardedNode.ToUInt64()
            Thread.MemoryBarrier()
            Return result
        End Function

        Public Overrides Sub SetField(field As Reflection.FieldInfo, value As Object)
            Thread.MemoryBarrier()
            _guardedNode.SetField(field, value)
        End Sub

        Public Sub New(guardedNode As IOperand)
            _guardedNode = guardedNode
        End Sub

    End Class

    Partial Private NotInheritable Class PairNode
        Inherits ValidatedNodeBase

        ''' <summary>
        ''' Reads always come from _second. A write stores into _second first, then copies _second's
        ''' resulting value into _first. That way _first receives the value exactly as _second kept
        ''' it, after any conversion _second applies on store.
        ''' </summary>
        Private _first As IOperand
        Private _second As IOperand

        Public Overrides Function GetValue() As Object
            Return _second.GetValue()
        End Function

        Public Overrides Sub SetValue(value As Object)
            _second.SetValue(value)
            ' This must run after the store into _second; reversed, _first would receive the old
            ' value.
            _first.SetValue(_second.GetValue())
        End Sub

        Public Overrides Function HasValue() As Boolean
            Return _second IsNot Nothing
        End Function

        Public Overrides Function Clone() As IOperand
            ' Argument order matches the constructor (second, first). The clone shares both
            ' operands instead of copying them.
            Return New PairNode(_second, _first)
        End Function

        Public Overrides Function GetValueType() As Type
            Return _second.GetValueType()
        End Function

        Public Sub New(second As IOperand, first As IOperand)
            _second = second
            _first = first
        End Sub

    End Class

    Partial Private NotInheritable Class FieldAccessNode
        Inherits ValidatedNodeBase

        Private _node As IOperand
        Private _fieldInfo As Reflection.FieldInfo

        ''' <summary>
        ''' When the underlying node has a pointer type and the field belongs to a struct, the
        ''' struct is read out of native memory at the node's pointer with PtrToStructure. The field
        ''' is then taken from that managed copy. Otherwise the field is read from the node's
        ''' managed value.
        ''' </summary>
        Public Overrides Function GetValue() As Object
            Dim target As Object

            If _node.GetValueType().IsPointer AndAlso _fieldInfo.DeclaringType.IsValueType Then
                target = Marshal.PtrToStructure(_node.GetNativePointer(), _fieldInfo.DeclaringType)
            Else
                target = _node.GetValue()
            End If

            Return _fieldInfo.GetValue(target)
        End Function

        Public Overrides Function Clone() As IOperand
            Return New FieldAccessNode(_fieldInfo, _node)
        End Function

        Public Overrides Sub SetValue(value As Object)
            ' Writing is left to the target node's SetField. That node decides how the change
            ' reaches its storage; ArrayElementNode, for one, re-stores the modified box into its
            ' array.
            _node.SetField(_fieldInfo, value)
        End Sub

        Public Overrides Function GetValueType() As Type
            Return _fieldInfo.FieldType
        End Function

        Public Sub New(fieldInfo As Reflection.FieldInfo, node As IOperand)
            _fieldInfo = fieldInfo
            _node = node
        End Sub

    End Class

    Partial Private NotInheritable Class ArrayElementNode
        Inherits ValidatedNodeBase

        Private _index As Integer
        Private _array As Array

        Public Overrides Function GetValue() As Object
            Return _array.GetValue(_index)
        End Function

        Public Overrides Function Clone() As IOperand
            Return New ArrayElementNode(_array, _index)
        End Function

        Public Overrides Sub SetValue(value As Object)
            ' Array.SetValue accepts only widening conversions of boxed primitives, so integral
            ' values are first converted to the exact element type. For example, a boxed Int32 5
            ' stored into an Int16 array becomes 5S here. Convert throws OverflowException for
            ' out-of-range values, such as 300 into a Byte element.
            Dim elementCode As TypeCode = Type.GetTypeCode(_array.GetType().GetElementType())

            Select Case elementCode
                Case TypeCode.Byte
                    value = Convert.ToByte(value)
                Case TypeCode.Char
                    value = Convert.ToChar(value)
                Case TypeCode.Int16
                    value = Convert.ToInt16(value)
                Case TypeCode.UInt16
                    value = Convert.ToUInt16(value)
                Case TypeCode.Int32
                    value = Convert.ToInt32(value)
                Case TypeCode.UInt32
                    value = Convert.ToUInt32(value)
                Case TypeCode.Int64
                    value = Convert.ToInt64(value)
                Case TypeCode.UInt64
                    value = Convert.ToUInt64(value)
                Case TypeCode.SByte
                    value = Convert.ToSByte(value)
            End Select

            _array.SetValue(value, _index)
        End Sub

        Public Overrides Function GetValueType() As Type
            Return _array.GetType().GetElementType()
        End Function

        ''' <summary>
        ''' Sets a field on the element held in this array slot.
        ''' </summary>
        Public Overrides Sub SetField(field As Reflection.FieldInfo, value As Object)
            Dim target As Object

            ' For a struct element this is a boxed copy, so the field write lands in the box, not
            ' in the array.
            target = GetValue()
            If TypeOf target Is ValueType Then
                field.SetValue(DirectCast(target, ValueType), value)
            Else
                field.SetValue(target, value)
            End If

            ' The modified box is stored back into the slot; without this step a struct field
            ' change would be lost. Reference-type elements are changed in place and need no
            ' write-back. A struct's type code is Object, so SetValue passes the box through
            ' unconverted.
            If TypeOf target Is ValueType Then
                SetValue(target)
            End If
        End Sub

        Public Sub New(array As Array, index As Integer)
            _array = array
            _index = index
        End Sub

    End Class

    Partial Private NotInheritable Class MethodBaseNode
        Inherits IConvertibleValue

        Private _method As Reflection.MethodBase

        ''' <summary>
        ''' Returns the native entry point from the method's runtime handle. A Nothing method fails
        ''' here with NullReferenceException.
        ''' </summary>
        Public Overrides Function GetNativePointer() As IntPtr
            Return _method.MethodHandle.GetFunctionPointer()
        End Function

        Public Overrides Function HasValue() As Boolean
            Return _method IsNot Nothing
        End Function

        Public Overrides Function GetValue() As Object
            Return _method
        End Function

        Public Overrides Sub SetValue(value As Object)
            _method = CType(value, Reflection.MethodBase)
        End Sub

        Public Overrides Function Clone() As IOperand
            Return New MethodBaseNode(_method)
        End Function

        Public Sub New(method As Reflection.MethodBase)
            _method = method
        End Sub

    End Class

    ''' <summary>
    ''' Holds a native pointer plus a signed integer node of the process pointer width. The
    ''' constructor and SetValue both rebuild the node, keeping the two in step, and every integer
    ''' conversion reads from the node.
    ''' </summary>
    Private NotInheritable Class IntPtrNode
        Inherits IConvertibleValue

        Public Sub New(pointer As IntPtr)
            _pointer = pointer
            _node = NodeFromIntPtr(_pointer)
        End Sub

        Private _pointer As IntPtr
        Private _node As IOperand

        Public Overrides Function GetNativePointer() As IntPtr
            Return _pointer
        End Function

        Public Overrides Function ToInt32() As Integer
            Return _node.ToInt32()
        End Function

        Public Overrides Function GetValue() As Object
            Return _pointer
        End Function

        Public Overrides Sub SetValue(value As Object)
            _pointer = CType(value, IntPtr)
            _node = NodeFromIntPtr(_pointer)
        End Sub

        Public Overrides Function Clone() As IOperand
            Return New IntPtrNode(_pointer)
        End Function

        Private Shared Function NodeFromIntPtr(pointer As IntPtr) As IOperand
            ' IntPtr.Size is 4 in a 32-bit process, where ToInt32 is exact. Otherwise the full
            ' 64-bit value is kept.
            If IntPtr.Size = 4 Then
                Return New Int32Value(pointer.ToInt32())
            Else
                Return New Int64Value(pointer.ToInt64())
            End If
        End Function

        Public Overrides Function ToInt64() As Int64
            Return _node.ToInt64()
        End Function

        Public Overrides Function HasValue() As Boolean
            ' A zero pointer counts as having no value.
            Return _pointer <> IntPtr.Zero
        End Function

        Public Overrides Function GetTypeCode() As TypeCode
            Return _node.GetTypeCode()
        End Function

        Public Overrides Function ToSByte() As SByte
            Return _node.ToSByte()
        End Function

        Public Overrides Function ToUInt16() As UInt16
            Return _node.ToUInt16()
        End Function

        Public Overrides Function ToDouble() As Double
            Return _node.ToDouble()
        End Function

        Public Overrides Function ToInt16() As Int16
            Return _node.ToInt16()
        End Function

        Public Overrides Function ToUInt32() As UInt32
            Return _node.ToUInt32()
        End Function

        Public Overrides Function ToByte() As Byte
            Return _node.ToByte()
        End Function

        Public Overrides Function ToSingle() As Single
            Return _node.ToSingle()
        End Function

        Public Overrides Function ToUInt64() As UInt64
            Return _node.ToUInt64()
        End Function

        Public Overrides Function ConvertTo(targetType As Type, sourceIsUnsigned As Boolean) As Object
            Return _node.ConvertTo(targetType, sourceIsUnsigned)
        End Function

        Public Overrides Function ToNativeUInt() As UIntPtr
            Return _node.ToNativeUInt()
        End Function

    End Class

    ''' <summary>
    ''' Holds an unsigned native pointer with a signed node built from the same bits. Numeric
    ''' conversions go through that signed node. ToNativeUInt and GetValue return the stored
    ''' unsigned pointer.
    ''' </summary>
    Private NotInheritable Class UIntPtrNode
        Inherits IConvertibleValue

        Sub New(pointer As UIntPtr)
            _pointer = pointer
            _node = NodeFromUIntPtr(_pointer)
        End Sub

        Private _pointer As UIntPtr
        Private _node As IOperand

        ''' <summary>
        ''' Reinterprets the unsigned bits as a signed value of the pointer width, without range
        ''' checks. On 64-bit, the bytes of the ULong are read back as a Long, so UInt64.MaxValue
        ''' becomes -1.
        ''' </summary>
        Private Shared Function NodeFromUIntPtr(pointer As UIntPtr) As IOperand
            If IntPtr.Size <> 4 Then
                Return New Int64Value(BitConverter.ToInt64(BitConverter.GetBytes(pointer.ToUInt64()), 0))
            Else
                ' The UInt32 widens to a Long with no sign, and the shift left by 32 puts bit 31
                ' in the sign bit. The arithmetic shift right by 32 then sign-extends. For
                ' example, &HFFFFFFFF (4294967295) becomes -4294967296 after the left shift and -1
                ' after the right shift, so CInt cannot overflow.
                Return New Int32Value(CInt(CLng(pointer.ToUInt32()) << 32 >> 32))
            End If
        End Function

        ''' <summary>
        ''' Goes through the signed node, unlike ToNativeUInt.
        ''' </summary>
        Public Overrides Function GetNativePointer() As IntPtr
            Return _node.GetNativePointer()
        End Function

        Public Overrides Function ToUInt32() As UInteger
            Return _node.ToUInt32()
        End Function

        Public Overrides Function ToInt64() As Long
            Return _node.ToInt64()
        End Function

        Public Overrides Function ToInt32() As Integer
            Return _node.ToInt32()
        End Function

        Public Overrides Function ToUInt64() As ULong
            Return _node.ToUInt64()
        End Function

        Public Overrides Function ConvertTo(targetType As Type, sourceIsUnsigned As Boolean) As Object
            Return _node.ConvertTo(targetType, sourceIsUnsigned)
        End Function

        Public Overrides Function GetValue() As Object
            Return _pointer
        End Function

        Public Overrides Sub SetValue(value As Object)
            _pointer = CType(value, UIntPtr)
            _node = NodeFromUIntPtr(_pointer)
        End Sub

        Public Overrides Function HasValue() As Boolean
            ' A zero pointer counts as having no value.
            Return _pointer <> UIntPtr.Zero
        End Function

        Public Overrides Function Clone() As IOperand
            Return New UIntPtrNode(_pointer)
        End Function

        Public Overrides Function ToSByte() As SByte
            Return _node.ToSByte()
        End Function

        Public Overrides Function ToUInt16() As UInt16
            Return _node.ToUInt16()
        End Function

        Public Overrides Function ToDouble() As Double
            Return _node.ToDouble()
        End Function

        Public Overrides Function ToInt16() As Int16
            Return _node.ToInt16()
        End Function

        Public Overrides Function ToByte() As Byte
            Return _node.ToByte()
        End Function

        Public Overrides Function ToSingle() As Single
            Return _node.ToSingle()
        End Function

        Public Overrides Function ToNativeUInt() As UIntPtr
            Return _pointer
        End Function

        Public Overrides Function GetTypeCode() As TypeCode
            Return _node.GetTypeCode()
        End Function

    End Class

    Partial Private NotInheritable Class EnumNode
        Inherits IConvertibleValue

        ''' <summary>
        ''' The enum value and the signed node derived from it are always set together by SetValue,
        ''' which the constructor also calls.
        ''' </summary>
        Private _enumValue As [Enum]
        Private _node As IOperand

        ''' <summary>
        ''' Maps the enum's underlying type code to a signed node. Byte and UInt16 values sit below
        ''' 2^31 and come through the UInt32 sign-extension unchanged. Only UInt32 values of 2^31 or
        ''' more turn negative; for example, 3000000000 becomes -1294967296. UInt64 values are
        ''' reinterpreted bit for bit as Int64.
        ''' </summary>
        Private Shared Function NodeFromEnum(enumValue As [Enum]) As IOperand
            Dim code As TypeCode
            Dim unsignedValue As UInteger

            code = enumValue.GetTypeCode()
            Select Case code
                Case TypeCode.Byte, TypeCode.UInt16, TypeCode.UInt32
                    unsignedValue = Convert.ToUInt32(enumValue)
                    Return New Int32Value(CInt(CLng(unsignedValue) << 32 >> 32))
                Case TypeCode.SByte, TypeCode.Int16, TypeCode.Int32
                    Return New Int32Value(Convert.ToInt32(enumValue))
                Case TypeCode.Int64
                    Return New Int64Value(Convert.ToInt64(enumValue))
                Case TypeCode.UInt64
                    Return New Int64Value(BitConverter.ToInt64(BitConverter.GetBytes(Convert.ToUInt64(enumValue)), 0))
            End Select

            ' Any underlying type code not listed above leaves the Select without a node and
            ' throws.
            Throw New InvalidOperationException
        End Function

        ''' <summary>
        ''' The pointer width follows the process: 32-bit reads ToInt32, 64-bit reads ToInt64.
        ''' </summary>
        Public Overrides Function GetNativePointer() As IntPtr
            If IntPtr.Size <> 4 Then
                Return New IntPtr(ToInt64())
            Else
                Return New IntPtr(ToInt32())
            End If
        End Function

        Public Overrides Function ToInt64() As Int64
            Return _node.ToInt64()
        End Function

        Public Overrides Function ToInt32() As Integer
            Return _node.ToInt32()
        End Function

        Public Overrides Function ToUInt64() As UInt64
            Return _node.ToUInt64()
        End Function

        Public Overrides Function GetTypeCode() As TypeCode
            Return _node.GetTypeCode()
        End Function

        Public Overrides Function ToSByte() As SByte
            Return _node.ToSByte()
        End Function

        Public Overrides Function ToUInt16() As UInt16
            Return _node.ToUInt16()
        End Function

        Public Overrides Function ToDouble() As Double
            Return _node.ToDouble()
        End Function

        Public Overrides Function ToInt16() As Int16
            Return _node.ToInt16()
        End Function

        Public Overrides Function ToUInt32() As UInt32
            Return _node.ToUInt32()
        End Function

        Public Overrides Function GetValue() As Object
            Return _enumValue
        End Function

        Public Overrides Sub SetValue(value As Object)
            If value Is Nothing Then
                ' Nothing is rejected up front; otherwise NodeFromEnum would fail on it. Because
                ' the constructor calls SetValue, construction is guarded too.
                Throw New ArgumentException
            End If
            ' A value that is not an enum, such as a boxed Integer, makes this cast throw before
            ' either field changes.
            _enumValue = CType(value, [Enum])
            _node = NodeFromEnum(_enumValue)
        End Sub

        Public Overrides Function ConvertTo(targetType As Type, sourceIsUnsigned As Boolean) As Object
            Return _node.ConvertTo(targetType, sourceIsUnsigned)
        End Function

        Public Overrides Function ToIntBox() As IConvertibleValue
            ' Returns the node's box rather than this node, so callers get the plain integer form.
            Return _node.ToIntBox()
        End Function

        Public Overrides Function ToNativeUInt() As UIntPtr
            ' Chooses the unsigned width by process: 32-bit reads ToUInt32, 64-bit reads ToUInt64,
            ' both from the signed node.
            If IntPtr.Size = 4 Then
                Return New UIntPtr(ToUInt32())
            Else
                Return New UIntPtr(ToUInt64())
            End If
        End Function

        Public Overrides Function ToByte() As Byte
            Return _node.ToByte()
        End Function

        Public Overrides Function ToSingle() As Single
            Return _node.ToSingle()
        End Function

        Public Overrides Function Clone() As IOperand
            ' Rebuilds a node from the same enum value through the constructor, so the clone
            ' passes the same Nothing check and cast.
            Return New EnumNode(_enumValue)
        End Function

        Public Overrides Function GetValueType() As Type
            ' Reports the enum type itself, while GetTypeCode reports the code of the derived
            ' integer node.
            Return _enumValue.GetType()
        End Function

        Public Sub New(value As [Enum])
            SetValue(value)
        End Sub

    End Class

End Class
