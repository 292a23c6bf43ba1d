' Evaluates integer arithmetic, bitwise, shift and comparison operations on 32- and 64-bit values,
' each kept as a signed field and read back as signed or unsigned on demand. The shared operation
' methods take IOperand arguments and read their bits through ToInt32, ToUInt32, ToInt64 or
' ToUInt64. They compute in the view chosen by an isUnsigned flag and wrap the answer in a new
' value object. With checkOverflow false, results wrap to 32 or 64 bits by widening to a larger
' type and cutting back. Comparisons in both widths return an Int32Value holding 1, 32 or 16.
Partial Public Class NumericOps

    Partial Private NotInheritable Class Int32Value
        Inherits IConvertibleValue

        ''' <summary>
        ''' Holds the 32 bits as a signed Integer; every unsigned view is derived from this one
        ''' field by masking or reinterpreting.
        ''' </summary>
        Private _value As Integer

        ''' <summary>
        ''' Multiplies in the signed or unsigned view and stores the low 32 bits of the product as
        ''' an Integer.
        ''' </summary>
        Public Shared Function Multiply(ByVal left As IOperand, ByVal right As IOperand, ByVal checkOverflow As Boolean, ByVal isUnsigned As Boolean) As IOperand
            Dim result As Integer
            If isUnsigned Then
                Dim a As UInteger = left.ToUInt32()
                Dim b As UInteger = right.ToUInt32()
                Dim product As UInteger
                If checkOverflow Then
                    ' The checked path uses the plain UInteger operator, so overflow handling is
                    ' left to the language's own rules for that type.
                    product = a * b
                Else
                    ' Two 32-bit factors always fit in 64 bits, since (2^32 - 1)^2 is below 2^64,
                    ' so the ULong product is exact and the mask keeps its low 32 bits. For
                    ' example, 65536 * 65536 gives 4294967296, which masks to 0.
                    product = CUInt((CULng(a) * CULng(b)) And &HFFFFFFFFUL)
                End If
                ' Shifting left 32 and then arithmetically right 32 sign-extends bit 31, so the
                ' UInteger pattern is reinterpreted as an Integer without a range check. For
                ' example, 4294967295 is stored as -1.
                result = CInt(CLng(product) << 32 >> 32)
            Else
                Dim a As Integer = left.ToInt32()
                Dim b As Integer = right.ToInt32()
                If checkOverflow Then
                    result = a * b
                Else
                    ' The Long product of two Integers is exact, with a size of at most 2^62, and
                    ' the shift pair keeps its low 32 bits sign-extended. For example, 46341 *
                    ' 46341 = 2147488281 wraps to -2147479015.
                    result = CInt((CLng(a) * CLng(b)) << 32 >> 32)
                End If
            End If
            Return New Int32Value(result)
        End Function

        Public Overrides Function ToUInt64() As ULong
            ' The Integer is sign-extended to Long before the mask clears the upper 32 bits, so -1
            ' gives 4294967295 rather than ULong.MaxValue.
            Return CULng(_value And &HFFFFFFFFL)
        End Function

        ''' <summary>
        ''' Has the same shape as Multiply: the unsigned path computes on UInteger and reinterprets
        ''' the result, and the signed path computes on Integer.
        ''' </summary>
        Public Shared Function Add(ByVal left As IOperand, ByVal right As IOperand, ByVal checkOverflow As Boolean, ByVal isUnsigned As Boolean) As IOperand
            Dim result As Integer
            If isUnsigned Then
                Dim a As UInteger = left.ToUInt32()
                Dim b As UInteger = right.ToUInt32()
                Dim total As UInteger
                If checkOverflow Then
                    total = a + b
                Else
                    ' The ULong sum of two UIntegers cannot overflow, and the mask wraps it, so
                    ' 4294967295 + 1 gives 0.
                    total = CUInt((CULng(a) + CULng(b)) And &HFFFFFFFFUL)
                End If
                result = CInt(CLng(total) << 32 >> 32)
            Else
                Dim a As Integer = left.ToInt32()
                Dim b As Integer = right.ToInt32()
                If checkOverflow Then
                    result = a + b
                Else
                    ' The exact Long sum is cut to its low 32 bits, so Integer.MaxValue + 1 gives
                    ' Integer.MinValue.
                    result = CInt((CLng(a) + CLng(b)) << 32 >> 32)
                End If
            End If
            Return New Int32Value(result)
        End Function

        Public Overrides Function ToInt64() As Long
            ' Widening sign-extends, so -1 stays -1; ToUInt64 gives the zero-extended view.
            Return _value
        End Function

        ''' <summary>
        ''' Bitwise results have the same bits in either view, so Xor, And and Or take no isUnsigned
        ''' flag.
        ''' </summary>
        Public Shared Function [Xor](ByVal left As IOperand, ByVal right As IOperand) As IOperand
            Dim a As Integer = left.ToInt32()
            Dim b As Integer = right.ToInt32()
            Return New Int32Value(a Xor b)
        End Function

        ''' <summary>
        ''' Returns 1 for equal, 32 for less than, and 16 for greater than. Int64Value.Compare
        ''' uses the same codes, so keep the two in step.
        ''' </summary>
        Public Shared Function Compare(ByVal left As IOperand, ByVal right As IOperand, ByVal isUnsigned As Boolean) As IOperand
            Dim result As Integer
            ' The flag changes the order only for values with bit 31 set. For example, -1 against
            ' 0 yields 16 unsigned, because -1 reads as 4294967295, but 32 signed.
            If isUnsigned Then
                Dim a As UInteger = left.ToUInt32()
                Dim b As UInteger = right.ToUInt32()
                If a = b Then
                    result = 1
                ElseIf a < b Then
                    result = 32
                Else
                    result = 16
                End If
            Else
                Dim a As Integer = left.ToInt32()
                Dim b As Integer = right.ToInt32()
                If a = b Then
                    result = 1
                ElseIf a < b Then
                    result = 32
                Else
                    result = 16
                End If
            End If
            Return New Int32Value(result)
        End Function

        Public Shared Function [And](ByVal left As IOperand, ByVal right As IOperand) As IOperand
            Dim a As Integer = left.ToInt32()
            Dim b As Integer = right.ToInt32()
            Return New Int32Value(a And b)
        End Function

        Public Overrides Function GetValue() As Object
            ' Returns the boxed signed Integer, never the unsigned reading.
            Return _value
        End Function

        Public Overrides Sub SetValue(ByVal value As Object)
            ' Convert.ToInt32 range-checks rather than wrapping, so a value above Integer.MaxValue
            ' throws OverflowException, and a Double is rounded to a whole number.
            _value = Convert.ToInt32(value)
        End Sub

        Public Overrides Function Clone() As IOperand
            ' The copy shares no state with the original, since the only field is a value type.
            Return New Int32Value(_value)
        End Function

        Public Overrides Function GetTypeCode() As TypeCode
            Return TypeCode.Int32
        End Function

        Public Overrides Function AsUnsigned() As IOperand
            ' The same 32 bits read as UInteger. For example, -1 gives 4294967295.
            Return New UInt32Box(ToUInt32())
        End Function

        ''' <summary>
        ''' Keeps only the low 32 bits, zero-extended, so -1 gives 4294967295.
        ''' </summary>
        Public Overrides Function ToUInt32() As UInteger
            Return CUInt(_value And &HFFFFFFFFL)
        End Function

        Public Overrides Function ToInt16() As Short
            ' Low 16 bits, sign-extended. For example, &H18000 gives -32768.
            Return CShort(_value << 16 >> 16)
        End Function

        Public Overrides Function ToUInt16() As UShort
            ' Keeps the low 16 bits, zero-extended, so -1 gives 65535.
            Return CUShort(_value And &HFFFF)
        End Function

        Public Overrides Function ToByte() As Byte
            ' Keeps the low 8 bits, so 300 gives 44 and -1 gives 255.
            Return CByte(_value And &HFF)
        End Function

        Public Overrides Function ToSByte() As SByte
            ' Keeps the low 8 bits, sign-extended by the shift pair, so 200 gives -56.
            Return CSByte(_value << 24 >> 24)
        End Function

        Public Overrides Function ToChar() As Char
            ' The mask keeps the argument in 0 to 65535, the range ChrW accepts as a UTF-16 code
            ' unit.
            Return ChrW(_value And &HFFFF)
        End Function

        ''' <summary>
        ''' Every 32-bit value, read as Integer or as UInteger, fits in a Long, so Int64Value's
        ''' checked conversion gives the answer: OverflowException out of range, ArgumentException
        ''' for a target it does not list.
        ''' </summary>
        Public Overrides Function ConvertTo(ByVal targetType As Type, ByVal sourceIsUnsigned As Boolean) As Object
            ' Widening to the reading the caller asked for comes before delegating. So -1 marked
            ' unsigned becomes 4294967295 and overflows an Int32 target, while the signed reading
            ' converts to -1. False is passed on because the Long already holds the intended
            ' number.
            Dim source As Long = If(sourceIsUnsigned, CLng(ToUInt32()), CLng(_value))
            Return New Int64Value(source).ConvertTo(targetType, False)
        End Function

        Public Shared Function Subtract(ByVal left As IOperand, ByVal right As IOperand, ByVal checkOverflow As Boolean, ByVal isUnsigned As Boolean) As IOperand
            Dim result As Integer
            If isUnsigned Then
                Dim a As UInteger = left.ToUInt32()
                Dim b As UInteger = right.ToUInt32()
                Dim difference As UInteger
                If checkOverflow Then
                    ' The checked path uses the plain UInteger operator, so going below zero is
                    ' handled by the language's own rules.
                    difference = a - b
                Else
                    ' The Long difference is exact, and the mask wraps it to 32 bits: 1 - 3 gives
                    ' 4294967294.
                    difference = CUInt((CLng(a) - CLng(b)) And &HFFFFFFFFL)
                End If
                ' Reinterprets as in Add, so 4294967294 is stored as -2.
                result = CInt(CLng(difference) << 32 >> 32)
            Else
                Dim a As Integer = left.ToInt32()
                Dim b As Integer = right.ToInt32()
                If checkOverflow Then
                    result = a - b
                Else
                    ' Integer.MinValue - 1 wraps to Integer.MaxValue.
                    result = CInt((CLng(a) - CLng(b)) << 32 >> 32)
                End If
            End If
            Return New Int32Value(result)
        End Function

        ''' <summary>
        ''' Both paths truncate toward zero, and a zero divisor throws DivideByZeroException in
        ''' either one.
        ''' </summary>
        Public Shared Function Divide(ByVal left As IOperand, ByVal right As IOperand, ByVal isUnsigned As Boolean) As IOperand
            Dim result As Integer
            If isUnsigned Then
                Dim a As UInteger = left.ToUInt32()
                Dim b As UInteger = right.ToUInt32()
                ' An unsigned quotient never exceeds the dividend, so only the reinterpretation is
                ' needed. For example, 4294967295 \ 1 is stored as -1.
                result = CInt(CLng(a \ b) << 32 >> 32)
            Else
                Dim a As Integer = left.ToInt32()
                Dim b As Integer = right.ToInt32()
                ' Signed division truncates toward zero, so -7 \ 2 gives -3.
                result = a \ b
            End If
            Return New Int32Value(result)
        End Function

        Public Shared Function Remainder(ByVal left As IOperand, ByVal right As IOperand, ByVal isUnsigned As Boolean) As IOperand
            If isUnsigned Then
                Dim a As UInteger = left.ToUInt32()
                Dim b As UInteger = right.ToUInt32()
                ' The unsigned remainder is below the divisor, so it always fits. For example, -1
                ' read unsigned gives 4294967295 Mod 10 = 5.
                Return New Int32Value(CInt(CLng(a Mod b) << 32 >> 32))
            End If

            Dim dividend As Integer = left.ToInt32()
            Dim divisor As Integer = right.ToInt32()
            ' Mod takes the sign of the dividend, so -7 Mod 3 gives -1 and 7 Mod -3 gives 1.
            Return New Int32Value(dividend Mod divisor)
        End Function

        Public Shared Function Negate(ByVal operand As IOperand) As IOperand
            Dim value As Integer = operand.ToInt32()
            ' Integer.MinValue has no positive counterpart and is returned unchanged.
            Dim negated As Integer = If(value = Integer.MinValue, Integer.MinValue, -value)
            Return New Int32Value(negated)
        End Function

        Public Shared Function [Not](ByVal operand As IOperand) As IOperand
            Dim value As Integer = operand.ToInt32()
            ' Flips every bit, so 0 gives -1 and 5 gives -6.
            Return New Int32Value(Not value)
        End Function

        Public Shared Function [Or](ByVal left As IOperand, ByVal right As IOperand) As IOperand
            Dim a As Integer = left.ToInt32()
            Dim b As Integer = right.ToInt32()
            Return New Int32Value(a Or b)
        End Function

        ''' <summary>
        ''' Only the low 5 bits of the count are used, so a count of 32 shifts by 0.
        ''' </summary>
        Public Shared Function ShiftLeft(ByVal left As IOperand, ByVal right As IOperand) As IOperand
            Dim value As Integer = left.ToInt32()
            Dim count As Integer = right.ToInt32()
            ' Bits shifted past bit 31 are dropped and the sign can change. For example, 1 shifted
            ' by 31 gives Integer.MinValue, and a count of 33 shifts by 1.
            Return New Int32Value(value << (count And 31))
        End Function

        ''' <summary>
        ''' The count is masked to 0–31. The unsigned path shifts in zeros, and the signed path
        ''' copies the sign bit.
        ''' </summary>
        Public Shared Function ShiftRight(ByVal left As IOperand, ByVal right As IOperand, ByVal isUnsigned As Boolean) As IOperand
            Dim count As Integer = right.ToInt32() And 31
            If isUnsigned Then
                ' For example, -16 read unsigned is 4294967280, and shifting it by 2 gives
                ' 1073741820, while the signed path below gives -4.
                Dim shifted As UInteger = left.ToUInt32() >> count
                Return New Int32Value(CInt(CLng(shifted) << 32 >> 32))
            End If

            Return New Int32Value(left.ToInt32() >> count)
        End Function

        Public Sub New(ByVal value As Integer)
            _value = value
        End Sub

    End Class

    Partial Private NotInheritable Class Int64Value
        Inherits IConvertibleValue

        ''' <summary>
        ''' Holds the 64 bits as a signed Long; unsigned views come from reinterpreting these bytes.
        ''' </summary>
        Private _number As Long

        Public Overrides Function ToInt16() As Short
            ' Keeps the low 16 bits, sign-extended, so &H18000 gives -32768.
            Return CShort(_number << 48 >> 48)
        End Function

        Public Overrides Function GetValueType() As Type
            ' Reports Long even when a caller treats the bits as unsigned.
            Return GetType(Long)
        End Function

        Public Shared Function BitwiseAnd(ByVal left As IOperand, ByVal right As IOperand) As IOperand
            Dim a As Long = left.ToInt64()
            Dim b As Long = right.ToInt64()
            Return New Int64Value(a And b)
        End Function

        Public Overrides Function AsUnsigned() As IOperand
            ' GetBytes and ToUInt64 use the same byte order, so the round trip copies the bit
            ' pattern unchanged and -1 gives 18446744073709551615. The same idiom is used wherever
            ' this class moves between Long and ULong.
            Return New UInt64Box(BitConverter.ToUInt64(BitConverter.GetBytes(_number), 0))
        End Function

        Public Overrides Function ToNativeUInt() As UIntPtr
            Dim value As ULong
            ' On 4-byte pointers the value is cut to its low 32 bits, zero-extended, because the
            ' UIntPtr constructor throws OverflowException there above UInteger.MaxValue. Any
            ' other size takes the full pattern.
            If UIntPtr.Size <> 4 Then
                value = BitConverter.ToUInt64(BitConverter.GetBytes(_number), 0)
            Else
                value = CULng(_number And &HFFFFFFFFL)
            End If
            Return New UIntPtr(value)
        End Function

        Public Overrides Function HasValue() As Boolean
            ' True for any nonzero pattern, negatives included.
            Return _number <> 0L
        End Function

        Public Shared Function Remainder(ByVal left As IOperand, ByVal right As IOperand, ByVal isUnsigned As Boolean) As IOperand
            If isUnsigned Then
                Dim a As ULong = left.ToUInt64()
                Dim b As ULong = right.ToUInt64()
                ' Mod on ULong; a zero divisor throws DivideByZeroException.
                Dim result As ULong = a Mod b
                Return New Int64Value(BitConverter.ToInt64(BitConverter.GetBytes(result), 0))
            End If

            Dim dividend As Long = left.ToInt64()
            Dim divisor As Long = right.ToInt64()
            ' The result takes the sign of the dividend, as in the 32-bit Remainder.
            Return New Int64Value(dividend Mod divisor)
        End Function

        Public Overrides Function ToSByte() As SByte
            ' Keeps the low 8 bits, sign-extended, so 200 gives -56.
            Return CSByte(_number << 56 >> 56)
        End Function

        Public Overrides Sub SetValue(ByVal value As Object)
            ' Convert.ToInt64 range-checks, so a too-large ULong or Double throws
            ' OverflowException instead of wrapping.
            _number = Convert.ToInt64(value)
        End Sub

        Public Shared Function Subtract(ByVal left As IOperand, ByVal right As IOperand, ByVal checkOverflow As Boolean, ByVal isUnsigned As Boolean) As IOperand
            Dim result As Long
            If isUnsigned Then
                Dim a As ULong = left.ToUInt64()
                Dim b As ULong = right.ToUInt64()
                Dim difference As ULong
                If checkOverflow Then
                    difference = a - b
                ElseIf a >= b Then
                    difference = a - b
                Else
                    ' Otherwise the wrapped result is 2^64 - (b - a), computed without leaving
                    ' ULong range because b - a is at least 1. For example, 1 - 3 gives
                    ' 18446744073709551614.
                    difference = ULong.MaxValue - (b - a) + 1UL
                End If
                ' Reinterprets the pattern as signed, so that example is stored as -2.
                result = BitConverter.ToInt64(BitConverter.GetBytes(difference), 0)
            Else
                Dim a As Long = left.ToInt64()
                Dim b As Long = right.ToInt64()
                If checkOverflow Then
                    result = a - b
                Else
                    ' Decimal holds the exact difference, which lies between -(2^64 - 1) and 2^64
                    ' - 1, so one correction by 2^64 always brings it into Long range. For
                    ' example, Long.MinValue - 1 becomes Long.MaxValue.
                    Dim difference As Decimal = CDec(a) - CDec(b)
                    If difference > Long.MaxValue Then
                        difference -= 18446744073709551616D
                    ElseIf difference < Long.MinValue Then
                        difference += 18446744073709551616D
                    End If
                    result = CLng(difference)
                End If
            End If
            Return New Int64Value(result)
        End Function

        Public Overrides Function ToUInt16() As UShort
            ' Keeps the low 16 bits, zero-extended, so -1 gives 65535.
            Return CUShort(_number And &HFFFFL)
        End Function

        Public Shared Function Sum(ByVal left As IOperand, ByVal right As IOperand, ByVal checkOverflow As Boolean, ByVal isUnsigned As Boolean) As IOperand
            Dim result As Long
            If isUnsigned Then
                Dim a As ULong = left.ToUInt64()
                Dim b As ULong = right.ToUInt64()
                Dim total As ULong
                If checkOverflow Then
                    total = a + b
                ElseIf b > ULong.MaxValue - a Then
                    total = b - (ULong.MaxValue - a) - 1UL
                Else
                    total = a + b
                End If
                result = BitConverter.ToInt64(BitConverter.GetBytes(total), 0)
            Else
                Dim a As Long = left.ToInt64()
                Dim b As Long = right.ToInt64()
                If checkOverflow Then
                    result = a + b
                Else
                    ' Uses the same single Decimal correction as Subtract, so Long.MaxValue + 1
                    ' gives Long.MinValue.
                    Dim total As Decimal = CDec(a) + CDec(b)
                    If total > Long.MaxValue Then
                        total -= 18446744073709551616D
                    ElseIf total < Long.MinValue Then
                        total += 18446744073709551616D
                    End If
                    result = CLng(total)
                End If
            End If
            Return New Int64Value(result)
        End Function

        Public Overrides Function ToUInt64() As ULong
            Return BitConverter.ToUInt64(BitConverter.GetBytes(_number), 0)
        End Function

        Public Overrides Function GetTypeCode() As TypeCode
            Return TypeCode.Int64
        End Function

        Public Overrides Function Clone() As IOperand
            Return New Int64Value(_number)
        End Function

        Public Overrides Function ToDouble() As Double
            ' Double has a 53-bit significand, so magnitudes above 2^53 can round. For example,
            ' 2^53 + 1 gives 2^53.
            Return CDbl(_number)
        End Function

        Public Overrides Function ToByte() As Byte
            Return CByte(_number And &HFFL)
        End Function

        Public Shared Function BitwiseNot(ByVal operand As IOperand) As IOperand
            Dim value As Long = operand.ToInt64()
            Return New Int64Value(Not value)
        End Function

        ''' <summary>
        ''' Returns an Int32Value with the same 1, 32 and 16 codes, so callers read results from
        ''' either width the same way. Unsigned, -1 against 1 gives 16.
        ''' </summary>
        Public Shared Function Compare(ByVal left As IOperand, ByVal right As IOperand, ByVal isUnsigned As Boolean) As IOperand
            Dim result As Integer
            If isUnsigned Then
                Dim a As ULong = left.ToUInt64()
                Dim b As ULong = right.ToUInt64()
                If a = b Then
                    result = 1
                ElseIf a < b Then
                    result = 32
                Else
                    result = 16
                End If
            Else
                Dim a As Long = left.ToInt64()
                Dim b As Long = right.ToInt64()
                If a = b Then
                    result = 1
                ElseIf a < b Then
                    result = 32
                Else
                    result = 16
                End If
            End If
            Return New Int32Value(result)
        End Function

        Public Overrides Function ToInt64() As Long
            Return _number
        End Function

        Public Overrides Function GetNativePointer() As IntPtr
            ' Shares ToNativeInt's rule for 4-byte pointers.
            Return ToNativeInt()
        End Function

        Public Overrides Function ConvertTo(ByVal targetType As Type, ByVal sourceIsUnsigned As Boolean) As Object
            ' IntPtr and UIntPtr are handled before the Select because Type.GetTypeCode reports
            ' both as TypeCode.Object.
            If targetType = GetType(IntPtr) Then
                If sourceIsUnsigned Then
                    Return New IntPtr(CLng(CULng(_number)))
                End If
                Return New IntPtr(_number)
            End If

            If targetType = GetType(UIntPtr) Then
                If sourceIsUnsigned Then
                    Return New UIntPtr(BitConverter.ToUInt64(BitConverter.GetBytes(_number), 0))
                End If
                Return New UIntPtr(CULng(_number))
            End If

            ' Each case converts with the language's conversion functions. Targets not listed,
            ' such as Single, Decimal, Char, Boolean or String, fall through to the
            ' ArgumentException below.
            Select Case Type.GetTypeCode(targetType)
                Case TypeCode.SByte
                    If sourceIsUnsigned Then
                        Return CSByte(CULng(_number))
                    End If
                    Return CSByte(_number)
                Case TypeCode.Byte
                    If sourceIsUnsigned Then
                        Return CByte(CULng(_number))
                    End If
                    Return CByte(_number)
                Case TypeCode.Int16
                    If sourceIsUnsigned Then
                        Return CShort(CULng(_number))
                    End If
                    Return CShort(_number)
                Case TypeCode.UInt16
                    If sourceIsUnsigned Then
                        Return CUShort(CUInt(_number))
                    End If
                    Return CUShort(_number)
                Case TypeCode.Int32
                    If sourceIsUnsigned Then
                        Return CInt(CULng(_number))
                    End If
                    Return CInt(_number)
                Case TypeCode.UInt32
                    If sourceIsUnsigned Then
                        Return CUInt(CULng(_number))
                    End If
                    Return CUInt(_number)
                Case TypeCode.Int64
                    If sourceIsUnsigned Then
                        Return CLng(CULng(_number))
                    End If
                    Return _number
                Case TypeCode.UInt64
                    If sourceIsUnsigned Then
                        ' Reinterprets the bits, so -1 gives ULong.MaxValue.
                        Return BitConverter.ToUInt64(BitConverter.GetBytes(_number), 0)
                    End If
                    Return CULng(_number)
                Case TypeCode.Double
                    If sourceIsUnsigned Then
                        ' Reads the bits as ULong first, so -1 gives about 1.8446744073709552E+19
                        ' instead of -1.
                        Return CDbl(BitConverter.ToUInt64(BitConverter.GetBytes(_number), 0))
                    End If
                    Return CDbl(_number)
            End Select

            Throw New ArgumentException()
        End Function

        Public Overrides Function GetValue() As Object
            Return _number
        End Function

        Public Shared Function Divide(ByVal left As IOperand, ByVal right As IOperand, ByVal isUnsigned As Boolean) As IOperand
            Dim result As Long
            If isUnsigned Then
                Dim a As ULong = left.ToUInt64()
                Dim b As ULong = right.ToUInt64()
                ' Reinterprets the unsigned quotient as signed; a zero divisor throws
                ' DivideByZeroException.
                result = BitConverter.ToInt64(BitConverter.GetBytes(a \ b), 0)
            Else
                Dim a As Long = left.ToInt64()
                Dim b As Long = right.ToInt64()
                result = a \ b
            End If
            Return New Int64Value(result)
        End Function

        Public Shared Function BitwiseOr(ByVal left As IOperand, ByVal right As IOperand) As IOperand
            Dim a As Long = left.ToInt64()
            Dim b As Long = right.ToInt64()
            Return New Int64Value(a Or b)
        End Function

        Public Shared Function ShiftRight(ByVal left As IOperand, ByVal right As IOperand, ByVal isUnsigned As Boolean) As IOperand
            If isUnsigned Then
                Dim value As ULong = left.ToUInt64()
                Dim count As Integer = right.ToInt32()
                ' The count is masked to 0 to 63, and zeros are shifted in, so -16 shifted by 2
                ' gives 4611686018427387900.
                Dim shifted As ULong = value >> (count And 63)
                Return New Int64Value(BitConverter.ToInt64(BitConverter.GetBytes(shifted), 0))
            End If

            Dim signedValue As Long = left.ToInt64()
            Dim signedCount As Integer = right.ToInt32()
            ' The signed shift copies the sign bit, so -16 shifted by 2 gives -4, and a count of
            ' 64 shifts by 0.
            Return New Int64Value(signedValue >> (signedCount And 63))
        End Function

        Public Overrides Function ToNativeInt() As IntPtr
            Dim value As Long
            ' On 4-byte pointers only the low 32 bits are kept, sign-extended, so the value fits a
            ' 32-bit IntPtr. For example, 4294967295 becomes -1.
            If IntPtr.Size <> 4 Then
                value = _number
            Else
                value = _number << 32 >> 32
            End If
            Return New IntPtr(value)
        End Function

        Public Overrides Function ToInt32() As Integer
            ' Keeps the low 32 bits, sign-extended, so 4294967296 gives 0 and 4294967295 gives -1.
            Return CInt(_number << 32 >> 32)
        End Function

        Public Overrides Function ToSingle() As Single
            ' Single has a 24-bit significand, so large magnitudes are rounded.
            Return CSng(_number)
        End Function

        Public Shared Function Negate(ByVal operand As IOperand) As IOperand
            Dim value As Long = operand.ToInt64()
            ' Long.MinValue has no positive counterpart and is returned unchanged.
            Dim negated As Long = If(value = Long.MinValue, Long.MinValue, -value)
            Return New Int64Value(negated)
        End Function

        Public Shared Function [Xor](ByVal left As IOperand, ByVal right As IOperand) As IOperand
            Dim a As Long = left.ToInt64()
            Dim b As Long = right.ToInt64()
            Return New Int64Value(a Xor b)
        End Function

        Public Shared Function ShiftLeft(ByVal left As IOperand, ByVal right As IOperand) As IOperand
            Dim value As Long = left.ToInt64()
            Dim count As Integer = right.ToInt32()
            ' The count is masked to 6 bits, so 64 shifts by 0 and 65 by 1; bits pushed past bit
            ' 63 are lost.
            Return New Int64Value(value << (count And 63))
        End Function

        Public Overrides Function ToChar() As Char
            ' The low 16 bits become a single UTF-16 code unit, so &H10041 gives "A".
            Return ChrW(CInt(_number And &HFFFFL))
        End Function

        Public Overrides Function ToUInt32() As UInteger
            ' Keeps the low 32 bits, zero-extended, so -1 gives 4294967295.
            Return CUInt(_number And &HFFFFFFFFL)
        End Function

        Public Sub New(ByVal value As Long)
            _number = value
        End Sub

    End Class

End Class
