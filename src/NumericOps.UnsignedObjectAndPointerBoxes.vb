' Wraps single numeric, object and pointer values as operands that convert between integer widths,
' clone themselves and take new values through SetValue. The unsigned wrappers reinterpret their
' bits when asked for the signed type of the same width, so ToIntBox can hand the value to the
' matching signed wrapper. PointerBox keeps the boxed pointer next to an integer operand resolved
' from its address and forwards every numeric conversion to that operand. Its shared compare, add
' and subtract methods choose 32- or 64-bit arithmetic from the process pointer size. The compare
' methods return 1, 32 or 16 in an Int32Value; in PointerBox these mean equal, left below and left
' above.
Imports System.Reflection

Partial Public Class NumericOps

    Partial Private NotInheritable Class SByteBox
        Inherits IOperand

        Public Overrides Function Clone() As IOperand
            ' The stored SByte is copied into the new box, so a later SetValue on either box
            ' leaves the other unchanged.
            Return New SByteBox(_sbyteValue)
        End Function

        Public Overrides Sub SetValue(value As Object)
            ' Convert.ToSByte takes any convertible input, but a number outside -128 to 127 raises
            ' OverflowException instead of wrapping.
            _sbyteValue = Convert.ToSByte(value)
        End Sub

        Public Overrides Function ToByte() As Byte
            ' Masking keeps the bit pattern and keeps CByte in range: -1 widens to &HFFFFFFFF, And
            ' &HFF gives 255.
            Return CByte(_sbyteValue And &HFF)
        End Function

        Public Overrides Function ToInt16() As Int16
            ' Widening keeps the sign, so -1 stays -1 here, while ToByte returns 255 for the same
            ' value.
            Return _sbyteValue
        End Function

        Public Overrides Function ToSByte() As SByte
            Return _sbyteValue
        End Function

        Public Sub New(value As SByte)
            _sbyteValue = value
        End Sub
    End Class

    Partial Private NotInheritable Class UInt32Box
        Inherits IOperand
        Private _uint32Value As UInt32

        Public Overrides Function Clone() As IOperand
            Return New UInt32Box(_uint32Value)
        End Function

        Public Overrides Sub SetValue(value As Object)
            ' Negative input or input above 4294967295 raises OverflowException.
            _uint32Value = Convert.ToUInt32(value)
        End Sub

        Public Overrides Function ToUInt16() As UInt16
            ' CType narrowing checks the value unless integer overflow checks are turned off for
            ' the project, so 70000 raises OverflowException rather than being truncated. ToInt16,
            ' ToSByte and ToByte below behave the same way.
            Return CType(_uint32Value, UInt16)
        End Function

        Public Overrides Function ToUInt32() As UInt32
            Return _uint32Value
        End Function

        Public Overrides Function ToInt16() As Int16
            Return CType(_uint32Value, Int16)
        End Function

        Public Overrides Function ToSByte() As SByte
            Return CType(_uint32Value, SByte)
        End Function

        Public Overrides Function ToInt32() As Int32
            ' Shifting left 32 moves the low word to the top, and the arithmetic shift right
            ' copies its sign bit back down. This reinterprets the bits without overflow:
            ' 4294967295 becomes -1 and 2147483648 becomes -2147483648.
            Return CInt(CLng(_uint32Value) << 32 >> 32)
        End Function

        Public Overrides Function ToByte() As Byte
            Return CType(_uint32Value, Byte)
        End Function

        ''' <summary>
        ''' The wrapper is the signed 32-bit kind, so the value goes through ToInt32 first.
        ''' </summary>
        Public Overrides Function ToIntBox() As IConvertibleValue
            Return New Int32Value(ToInt32())
        End Function

        Public Overrides Function GetValueType() As Type
            Return GetType(UInt32)
        End Function

        ''' <summary>
        ''' The value is boxed as UInt32, matching GetValueType, not the signed wrapper form.
        ''' </summary>
        Public Overrides Function GetValue() As Object
            Return _uint32Value
        End Function

        Public Sub New(value As UInt32)
            _uint32Value = value
        End Sub
    End Class

    Private NotInheritable Class UInt64Box
        Inherits IOperand
        Private _uint64Value As UInt64
        Public Sub New(value As UInt64)
            _uint64Value = value
        End Sub

        Public Overrides Function Clone() As IOperand
            Return New UInt64Box(_uint64Value)
        End Function

        Public Overrides Sub SetValue(value As Object)
            ' Convert.ToUInt64 rejects negative input with OverflowException.
            _uint64Value = Convert.ToUInt64(value)
        End Sub

        Public Overrides Function ToUInt16() As UInt16
            ' As in UInt32Box, these CType narrowings check the value, so a value too large for
            ' the target raises OverflowException instead of being cut to its low bits.
            Return CType(_uint64Value, UInt16)
        End Function

        Public Overrides Function ToUInt32() As UInt32
            Return CType(_uint64Value, UInt32)
        End Function

        Public Overrides Function ToInt16() As Int16
            Return CType(_uint64Value, Int16)
        End Function

        Public Overrides Function ToSByte() As SByte
            Return CType(_uint64Value, SByte)
        End Function

        Public Overrides Function ToUInt64() As UInt64
            Return _uint64Value
        End Function

        Public Overrides Function ToInt64() As Int64
            ' The eight bytes are written and read back in the same machine byte order, so only
            ' the sign interpretation changes: 18446744073709551615 gives -1 and
            ' 9223372036854775808 gives Int64.MinValue.
            Return BitConverter.ToInt64(BitConverter.GetBytes(_uint64Value), 0)
        End Function

        Public Overrides Function ToInt32() As Int32
            ' Unlike ToInt64, this converts by value, so 4294967295 raises OverflowException
            ' instead of becoming -1.
            Return CType(_uint64Value, Int32)
        End Function

        Public Overrides Function ToByte() As Byte
            Return CType(_uint64Value, Byte)
        End Function

        ''' <summary>
        ''' The wrapper is the signed 64-bit kind, so the value goes through ToInt64 first.
        ''' </summary>
        Public Overrides Function ToIntBox() As IConvertibleValue
            Return New Int64Value(ToInt64())
        End Function

        Public Overrides Function GetValueType() As Type
            Return GetType(UInt64)
        End Function

        ''' <summary>
        ''' The value is boxed as UInt64, matching GetValueType.
        ''' </summary>
        Public Overrides Function GetValue() As Object
            Return _uint64Value
        End Function
    End Class

    Partial Private NotInheritable Class ObjectBox
        Inherits IConvertibleValue
        Private _value As Object

        ''' <summary>
        ''' Identity comparison only. The result is 1 when both sides return the same reference or
        ''' both return Nothing. It is 32 when they differ and the right side is not Nothing, and 16
        ''' when only the right side is Nothing.
        ''' </summary>
        Public Shared Function CompareValues(left As IOperand, right As IOperand) As IOperand
            Dim result As Integer

            Dim leftValue As Object = left.GetValue()
            Dim rightValue As Object = right.GetValue()
            ' Is compares references, not contents, so two equal numbers in separate boxes give
            ' 32, not 1.
            If leftValue Is rightValue Then
                result = 1
            Else
                If (rightValue IsNot Nothing) Then
                    result = 32
                Else
                    result = 16
                End If
            End If
            Return New Int32Value(result)
        End Function

        Public Overrides Function GetTypeCode() As TypeCode
            Return TypeCode.Object
        End Function

        Public Overrides Function GetValue() As Object
            Return _value
        End Function

        Public Overrides Function HasValue() As Boolean
            ' An ObjectBox built with Nothing reports no value; any other object counts as a
            ' value.
            Return (_value IsNot Nothing)
        End Function

        Public Overrides Sub SetValue(value As Object)
            _value = value
        End Sub

        Public Overrides Function Clone() As IOperand
            ' The clone holds the same reference as this box, so a mutable object it points to is
            ' shared between the two.
            Return New ObjectBox(_value)
        End Function

        Public Sub New(value As Object)
            _value = value
        End Sub
    End Class

    Partial Private NotInheritable Class PointerBox
        Inherits IConvertibleValue
        ''' <summary>
        ''' Integer operand built from the address by ResolveIntPtr and rebuilt on every SetValue;
        ''' all numeric conversions read from it.
        ''' </summary>
        Private _inner As IOperand
        ''' <summary>
        ''' Pointer type given at construction; SetValue does not change it, and arithmetic results
        ''' reuse it.
        ''' </summary>
        Private _valueType As Type
        ''' <summary>
        ''' The pointer value exactly as it was passed in, returned by GetValue.
        ''' </summary>
        Private _boxed As Object

        Private Shared Function UnboxPointer(value As Object) As IntPtr
            ' Visual Basic has no pointer syntax, so IntPtr's void* constructor is looked up with
            ' MakePointerType and invoked through reflection. An argument the constructor cannot
            ' accept makes Invoke throw.
            Dim constructor As ConstructorInfo = GetType(IntPtr).GetConstructor(New Type() {GetType(System.Void).MakePointerType()})
            Return DirectCast(constructor.Invoke(New Object() {value}), IntPtr)
        End Function

        Private Shared Function BoxPointer(address As IntPtr, pointerType As Type) As Object
            ' Calls Pointer.Box through reflection to wrap the address together with the pointer
            ' type; the result becomes the new box's stored value.
            Dim boxMethod As MethodInfo = GetType(Pointer).GetMethod("Box")
            Return boxMethod.Invoke(Nothing, New Object() {address, pointerType})
        End Function

        Private Shared Function ResolveIntPtr(value As Object) As IOperand
            Dim resolved As IntPtr
            ' Nothing is treated as the zero address, so a null PointerBox still converts to 0.
            If (value Is Nothing) Then
                resolved = IntPtr.Zero
            Else
                resolved = UnboxPointer(value)
            End If
            ' The operand width follows the process: Int32Value in a 32-bit process, Int64Value
            ' otherwise.
            If (IntPtr.Size = 4) Then
                Return New Int32Value(resolved.ToInt32())
            End If
            Return New Int64Value(resolved.ToInt64())
        End Function

        Public Overrides Function ToByte() As Byte
            ' Every To* conversion forwards to _inner, so results depend on the Int32Value or
            ' Int64Value rules for the address, not on the pointer type.
            Return _inner.ToByte()
        End Function

        Public Overrides Function ToUInt64() As UInt64
            Return _inner.ToUInt64()
        End Function

        Public Overrides Function ToNativeInt() As IntPtr
            Return _inner.ToNativeInt()
        End Function

        Public Overrides Function ToInt16() As Int16
            Return _inner.ToInt16()
        End Function

        Public Overrides Function ToInt32() As Int32
            Return _inner.ToInt32()
        End Function

        Public Overrides Function ToUInt32() As UInt32
            Return _inner.ToUInt32()
        End Function

        Public Overrides Function ToSByte() As SByte
            Return _inner.ToSByte()
        End Function

        Public Overrides Function ToSingle() As Single
            Return _inner.ToSingle()
        End Function

        Public Overrides Function ToDouble() As Double
            Return _inner.ToDouble()
        End Function

        Public Overrides Function ToInt64() As Int64
            Return _inner.ToInt64()
        End Function

        Public Overrides Function ToNativeUInt() As UIntPtr
            Return _inner.ToNativeUInt()
        End Function

        Public Overrides Function ToUInt16() As UInt16
            Return _inner.ToUInt16()
        End Function

        Public Overrides Function GetTypeCode() As TypeCode
            ' This code is the width switch used by CompareValues, AddValues and SubtractValues:
            ' UInt32 selects their 32-bit branch and UInt64 their 64-bit branch.
            If (IntPtr.Size = 4) Then
                Return TypeCode.UInt32
            End If
            Return TypeCode.UInt64
        End Function

        Public Overrides Function GetValueType() As Type
            Return _valueType
        End Function

        Public Overrides Function ConvertTo(targetType As Type, sourceIsUnsigned As Boolean) As Object
            ' Conversion to another type also goes through the resolved integer, with the caller's
            ' signedness flag.
            Return _inner.ConvertTo(targetType, sourceIsUnsigned)
        End Function

        Public Overrides Function GetValue() As Object
            Return _boxed
        End Function

        Public Overrides Function HasValue() As Boolean
            Return (_boxed IsNot Nothing)
        End Function

        ''' <summary>
        ''' Precondition: at least one operand must be a PointerBox. If left is not one, right is
        ''' cast, and that cast fails when neither is. The other operand is read through its own To*
        ''' conversions at the width chosen by the pointer.
        ''' </summary>
        Public Shared Function CompareValues(left As IOperand, right As IOperand, isUnsigned As Boolean) As IOperand
            Dim result As Integer

            Dim pointerValue As PointerBox
            If (TypeOf left Is PointerBox) Then
                pointerValue = DirectCast(left, PointerBox)
            Else
                pointerValue = DirectCast(right, PointerBox)
            End If
            ' Example in a 32-bit process: comparing 16 with 4294967280 as unsigned gives 32,
            ' while comparing 16 with -16 as signed gives 16.
            If (pointerValue.GetTypeCode() = TypeCode.UInt32) Then
                If isUnsigned Then
                    Dim leftUInt, rightUInt As UInt32

                    leftUInt = left.ToUInt32()
                    rightUInt = right.ToUInt32()
                    If (leftUInt = rightUInt) Then
                        result = 1
                    Else
                        ' Equality is already handled above, so <= holds here only when left is
                        ' strictly smaller.
                        If (leftUInt <= rightUInt) Then
                            result = 32
                        Else
                            result = 16
                        End If
                    End If
                Else
                    Dim leftInt, rightInt As Int32

                    leftInt = left.ToInt32()
                    rightInt = right.ToInt32()
                    If (leftInt = rightInt) Then
                        result = 1
                    Else
                        If (leftInt <= rightInt) Then
                            result = 32
                        Else
                            result = 16
                        End If
                    End If
                End If
            Else
                If isUnsigned Then
                    Dim leftULong, rightULong As UInt64

                    leftULong = left.ToUInt64()
                    rightULong = right.ToUInt64()
                    If (leftULong = rightULong) Then
                        result = 1
                    Else
                        If (leftULong <= rightULong) Then
                            result = 32
                        Else
                            result = 16
                        End If
                    End If
                Else
                    Dim leftLong, rightLong As Int64

                    leftLong = left.ToInt64()
                    rightLong = right.ToInt64()
                    If (leftLong = rightLong) Then
                        result = 1
                    Else
                        If (leftLong <= rightLong) Then
                            result = 32
                        Else
                            result = 16
                        End If
                    End If
                End If
            End If
            Return New Int32Value(result)
        End Function

        ''' <summary>
        ''' Same precondition and width choice as CompareValues. The sum is wrapped as a new
        ''' PointerBox carrying the pointer type of the PointerBox operand, so pointer plus integer
        ''' stays a pointer.
        ''' </summary>
        Public Shared Function AddValues(left As IOperand, right As IOperand, checkOverflow As Boolean, isUnsigned As Boolean) As IOperand
            Dim pointerValue As PointerBox
            Dim address As IntPtr
            If (TypeOf left Is PointerBox) Then
                pointerValue = DirectCast(left, PointerBox)
            Else
                pointerValue = DirectCast(right, PointerBox)
            End If
            If (pointerValue.GetTypeCode() = TypeCode.UInt32) Then
                Dim result32 As Int32
                If isUnsigned Then
                    Dim leftUInt, rightUInt, sumUInt As UInt32
                    leftUInt = left.ToUInt32()
                    rightUInt = right.ToUInt32()
                    ' When overflow checking is off, the sum comes from Int32Value.Add with its
                    ' check flag False. When it is on, native VB addition is used, which raises
                    ' OverflowException under default project settings.
                    If Not checkOverflow Then
                        sumUInt = Int32Value.Add(left, right, False, True).ToUInt32()
                    Else
                        sumUInt = leftUInt + rightUInt
                    End If
                    ' The unsigned sum's bits are taken as Int32 so they can build a 32-bit IntPtr.
                    result32 = CInt(CLng(sumUInt) << 32 >> 32)
                Else
                    Dim leftInt, rightInt, sumInt As Int32
                    leftInt = left.ToInt32()
                    rightInt = right.ToInt32()
                    If Not checkOverflow Then
                        sumInt = Int32Value.Add(left, right, False, False).ToInt32()
                    Else
                        sumInt = leftInt + rightInt
                    End If
                    result32 = sumInt
                End If
                ' Building the IntPtr from an Int32 keeps the 32-bit branch within range of the
                ' IntPtr constructor.
                address = New IntPtr(result32)
            Else
                Dim result64 As Int64
                If isUnsigned Then
                    Dim leftULong, rightULong, sumULong As UInt64
                    leftULong = left.ToUInt64()
                    rightULong = right.ToUInt64()
                    If Not checkOverflow Then
                        sumULong = Int64Value.Sum(left, right, False, True).ToUInt64()
                    Else
                        sumULong = leftULong + rightULong
                    End If
                    ' Reinterprets the unsigned sum as Int64 without overflow: &HFFFFFFFFFFFFFFFF
                    ' becomes -1, which the IntPtr constructor accepts.
                    result64 = BitConverter.ToInt64(BitConverter.GetBytes(sumULong), 0)
                Else
                    Dim leftLong, rightLong, sumLong As Int64
                    leftLong = left.ToInt64()
                    rightLong = right.ToInt64()
                    If Not checkOverflow Then
                        sumLong = Int64Value.Sum(left, right, False, False).ToInt64()
                    Else
                        sumLong = leftLong + rightLong
                    End If
                    result64 = sumLong
                End If
                address = New IntPtr(result64)
            End If
            ' The pointer type is taken from the PointerBox operand even when that operand is on
            ' the right.
            Return New PointerBox(BoxPointer(address, pointerValue.GetValueType()), pointerValue.GetValueType())
        End Function

        ''' <summary>
        ''' Mirrors AddValues, with the same operand precondition, width choice and wrapping of the
        ''' result into a new PointerBox.
        ''' </summary>
        Public Shared Function SubtractValues(left As IOperand, right As IOperand, checkOverflow As Boolean, isUnsigned As Boolean) As IOperand
            Dim pointerValue As PointerBox
            Dim address As IntPtr
            If (TypeOf left Is PointerBox) Then
                pointerValue = DirectCast(left, PointerBox)
            Else
                pointerValue = DirectCast(right, PointerBox)
            End If
            If (pointerValue.GetTypeCode() = TypeCode.UInt32) Then
                Dim result32 As Int32
                If isUnsigned Then
                    Dim leftUInt, rightUInt, differenceUInt As UInt32
                    leftUInt = left.ToUInt32()
                    rightUInt = right.ToUInt32()
                    If Not checkOverflow Then
                        differenceUInt = Int32Value.Subtract(left, right, False, True).ToUInt32()
                    Else
                        ' With checking on, 5 - 8 on UInt32 raises OverflowException under default
                        ' settings. Without checking, Int32Value.Subtract supplies the result.
                        differenceUInt = leftUInt - rightUInt
                    End If
                    ' Reinterprets the difference as Int32: 4294967293 becomes -3.
                    result32 = CInt(CLng(differenceUInt) << 32 >> 32)
                Else
                    Dim leftInt, rightInt, differenceInt As Int32
                    leftInt = left.ToInt32()
                    rightInt = right.ToInt32()
                    If Not checkOverflow Then
                        differenceInt = Int32Value.Subtract(left, right, False, False).ToInt32()
                    Else
                        differenceInt = leftInt - rightInt
                    End If
                    result32 = differenceInt
                End If
                address = New IntPtr(result32)
            Else
                Dim result64 As Int64
                If isUnsigned Then
                    Dim leftULong, rightULong, differenceULong As UInt64
                    leftULong = left.ToUInt64()
                    rightULong = right.ToUInt64()
                    If Not checkOverflow Then
                        differenceULong = Int64Value.Subtract(left, right, False, True).ToUInt64()
                    Else
                        differenceULong = leftULong - rightULong
                    End If
                    ' Reinterprets the difference as Int64 through its bytes, as in AddValues.
                    result64 = BitConverter.ToInt64(BitConverter.GetBytes(differenceULong), 0)
                Else
                    Dim leftLong, rightLong, differenceLong As Int64
                    leftLong = left.ToInt64()
                    rightLong = right.ToInt64()
                    If Not checkOverflow Then
                        differenceLong = Int64Value.Subtract(left, right, False, False).ToInt64()
                    Else
                        differenceLong = leftLong - rightLong
                    End If
                    result64 = differenceLong
                End If
                address = New IntPtr(result64)
            End If
            Return New PointerBox(BoxPointer(address, pointerValue.GetValueType()), pointerValue.GetValueType())
        End Function

        Public Overrides Function Clone() As IOperand
            ' The clone shares the boxed pointer but re-resolves its own _inner, so the two boxes
            ' never share the integer operand.
            Return New PointerBox(_boxed, _valueType)
        End Function

        Public Overrides Sub SetValue(value As Object)
            ' _boxed and _inner are always set together here, which keeps GetValue and the numeric
            ' conversions describing the same address.
            _boxed = value
            _inner = ResolveIntPtr(value)
        End Sub

        Public Sub New(value As Object, valueType As Type)
            ' _valueType is set first, and the constructor then routes the value through SetValue
            ' so that _inner is resolved at creation as well.
            _valueType = valueType
            SetValue(value)
        End Sub

    End Class

    Partial Private NotInheritable Class ObjectFieldCopier
        Inherits IConvertibleValue
        Private _innerValue As Object

        Public Overrides Sub SetValue(value As Object)
            ' Only Nothing or a value-type instance is accepted; any reference-type object, such
            ' as a string, raises ArgumentException.
            If (value IsNot Nothing) AndAlso (TryCast(value, ValueType) Is Nothing) Then
                Throw New ArgumentException
            End If
            _innerValue = value
        End Sub

        Public Sub New(value As Object)
            ' Construction goes through SetValue, so the value-type rule holds from creation and a
            ' reference-type argument fails the constructor.
            SetValue(value)
        End Sub
    End Class

End Class
