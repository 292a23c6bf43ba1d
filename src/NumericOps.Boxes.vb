Partial Public Class NumericOps

    Partial Private NotInheritable Class Int64Value
        Inherits IConvertibleValue

        '''<summary>
        '''Type-specific implementation of MUL for two values of the underlying type.
        '''</summary>
        Public Shared Function MultiplyLong(ByVal left As IOperand, ByVal right As IOperand, ByVal checkOverflow As Boolean, ByVal isUnsigned As Boolean) As IOperand
            ' The result is always held as a signed Int64Value. isUnsigned only selects whether
            ' operands are read through ToUInt64 or ToInt64, and with that which range a checked
            ' product must fit.
            Dim product As Long
            If isUnsigned Then
                Dim leftValue As ULong = left.ToUInt64()
                Dim rightValue As ULong = right.ToUInt64()
                Dim unsignedProduct As ULong
                If Not checkOverflow Then
                    ' On this path the product wraps modulo 2^64. The helper is used because a
                    ' plain ULong multiply throws instead of wrapping when integer overflow checks
                    ' are on.
                    unsignedProduct = MultiplyWrapped(leftValue, rightValue)
                Else
                    ' Under the default overflow checking, a product above ULong.MaxValue raises
                    ' OverflowException here.
                    unsignedProduct = leftValue * rightValue
                End If
                ' The ULong bits are reinterpreted as Long, not converted, so a product above
                ' Long.MaxValue turns negative instead of raising an error. For example,
                ' &HFFFFFFFFFFFFFFFF is stored as -1.
                product = BitConverter.ToInt64(BitConverter.GetBytes(unsignedProduct), 0)
            Else
                Dim leftValue As Long = left.ToInt64()
                Dim rightValue As Long = right.ToInt64()
                If Not checkOverflow Then
                    ' Two's-complement multiplication yields the same low 64 bits whether operands
                    ' are read as signed or unsigned. The signed operands are therefore
                    ' reinterpreted bit for bit as ULong, multiplied with wrapping and
                    ' reinterpreted back. Example: -1 becomes &HFFFFFFFFFFFFFFFF, times 2 gives
                    ' &HFFFFFFFFFFFFFFFE, which reads back as -2. BitConverter keeps the bits of a
                    ' negative operand, where CULng would reject it.
                    Dim wrapped As ULong = MultiplyWrapped(BitConverter.ToUInt64(BitConverter.GetBytes(leftValue), 0), BitConverter.ToUInt64(BitConverter.GetBytes(rightValue), 0))
                    product = BitConverter.ToInt64(BitConverter.GetBytes(wrapped), 0)
                Else
                    ' Likewise, under the default checking, a product outside the Long range
                    ' raises OverflowException.
                    product = leftValue * rightValue
                End If
            End If
            Return New Int64Value(product)
        End Function

        '''<summary>
        '''Multiplies two 64-bit values and keeps the low 64 bits of the product.
        '''</summary>
        Private Shared Function MultiplyWrapped(ByVal left As ULong, ByVal right As ULong) As ULong
            ' The operands are split into 32-bit halves so every partial product is at most (2^32
            ' - 1)^2, which fits in a ULong. A direct ULong multiply would raise OverflowException
            ' under Visual Basic's default integer overflow checking whenever the true product
            ' needs more than 64 bits.
            Dim leftLow As ULong = left And &HFFFFFFFFUL
            Dim leftHigh As ULong = left >> 32
            Dim rightLow As ULong = right And &HFFFFFFFFUL
            Dim rightHigh As ULong = right >> 32
            Dim low As ULong = leftLow * rightLow
            ' Only the low 32 bits of each cross product are kept, because their upper halves
            ' would land at bit 64 or above and be dropped anyway. The high-by-high product is
            ' never formed for the same reason. The carry out of the low product (low >> 32) is
            ' added here. Three terms, each below 2^32, sum to less than 2^34, so this addition
            ' cannot overflow a ULong.
            Dim middle As ULong = ((leftHigh * rightLow) And &HFFFFFFFFUL) + ((leftLow * rightHigh) And &HFFFFFFFFUL) + (low >> 32)
            ' Bits 32 to 63 come from the low half of middle and bits 0 to 31 from the low half of
            ' low. Example: &HFFFFFFFFFFFFFFFF times 2 gives low = &H1FFFFFFFE and middle =
            ' &HFFFFFFFE + 0 + 1 = &HFFFFFFFF, so the result is &HFFFFFFFFFFFFFFFE, the true
            ' product modulo 2^64. Without wrap, (2^32 + 3) times 5 gives low = 15, middle = 5 and
            ' a result of 5 * 2^32 + 15.
            Return ((middle And &HFFFFFFFFUL) << 32) Or (low And &HFFFFFFFFUL)
        End Function
    End Class

    ''' <summary>
    ''' Holds a Single. Integer conversions truncate toward zero with Fix and raise
    ''' OverflowException when the truncated value is out of range. Arithmetic follows IEEE rules,
    ''' producing infinity or NaN instead of errors.
    ''' </summary>
    Private NotInheritable Class SingleBox
        Inherits IConvertibleValue
        Private _singleValue As Single

        '''<summary>
        '''Explicit conversion method from type to character.
        '''</summary>
        Public Overrides Function ToChar() As Char
            ' Fix truncates toward zero before narrowing, because CUShort alone rounds to the
            ' nearest even integer. Example: 2.7 becomes 2 rather than 3, and -0.7 becomes 0
            ' rather than raising. A truncated value outside 0 to 65535 raises OverflowException
            ' under the default checking.
            Return ChrW(CUShort(Fix(_singleValue)))
        End Function

        '''<summary>
        '''Type-specific implementation of SUB for two values of the underlying type.
        '''</summary>
        Public Shared Function SubtractSingle(ByVal left As IOperand, ByVal right As IOperand, ByVal checkOverflow As Boolean, ByVal isUnsigned As Boolean) As IOperand
            ' When isUnsigned is set, each operand is passed through AsUnsigned before being read
            ' as Single; otherwise it is read as it stands.
            Dim leftValue As Single = If(isUnsigned, left.AsUnsigned(), left).ToSingle()
            Dim rightValue As Single = If(isUnsigned, right.AsUnsigned(), right).ToSingle()
            Return New SingleBox(leftValue - rightValue)
        End Function

        '''<summary>
        '''Returns the platform specific implementation for the System.IntPtr type.
        '''</summary>
        Public Overrides Function ToNativeInt() As IntPtr
            Dim result As Long
            ' The pointer width decides the range: in a 4-byte process the truncated value must
            ' fit in Integer, otherwise in Long.
            If IntPtr.Size <> 4 Then
                result = CLng(Fix(_singleValue))
            Else
                result = CInt(Fix(_singleValue))
            End If
            Return New IntPtr(result)
        End Function

        '''<summary>
        '''Explicit conversion method from type to Double.
        '''</summary>
        Public Overrides Function ToDouble() As Double
            ' Widening from Single to Double is exact, so no value changes here.
            Return _singleValue
        End Function

        '''<summary>
        '''Sets the value of this type-specific representation to that of the object in a
        '''generic type.
        '''</summary>
        Public Overrides Sub SetValue(ByVal value As Object)
            ' Convert.ToSingle accepts any IConvertible value, so boxed integers and numeric
            ' strings are converted rather than rejected. The result is rounded to Single
            ' precision.
            _singleValue = Convert.ToSingle(value)
        End Sub

        '''<summary>
        '''Explicit conversion method from type to Int64.
        '''</summary>
        Public Overrides Function ToInt64() As Long
            ' Same truncation as the other integer conversions: -3.9 gives -3, and the truncated
            ' value must fit in Long.
            Return CLng(Fix(_singleValue))
        End Function

        '''<summary>
        '''Returns the platform specific implementation for the System.UIntPtr type.
        '''</summary>
        Public Overrides Function ToNativeUInt() As UIntPtr
            Dim result As ULong
            ' A 4-byte process limits the truncated value to the UInteger range, an 8-byte process
            ' to the ULong range.
            If IntPtr.Size = 4 Then
                result = CUInt(Fix(_singleValue))
            Else
                result = CULng(Fix(_singleValue))
            End If
            Return New UIntPtr(result)
        End Function

        '''<summary>
        '''Explicit conversion method from type to Byte.
        '''</summary>
        Public Overrides Function ToByte() As Byte
            ' The fraction is dropped first, so 255.9 gives 255, while 256 or -1 raise
            ' OverflowException under the default checking.
            Return CByte(Fix(_singleValue))
        End Function

        '''<summary>
        '''Returns the Single value of the current instance.
        '''</summary>
        Public Overrides Function ToSingle() As Single
            Return _singleValue
        End Function

        '''<summary>
        '''Type-specific implementation of MUL for two values of the underlying type.
        '''</summary>
        Public Shared Function MultiplySingle(ByVal left As IOperand, ByVal right As IOperand, ByVal checkOverflow As Boolean, ByVal isUnsigned As Boolean) As IOperand
            Dim leftValue As Single = If(isUnsigned, left.AsUnsigned(), left).ToSingle()
            Dim rightValue As Single = If(isUnsigned, right.AsUnsigned(), right).ToSingle()
            Return New SingleBox(leftValue * rightValue)
        End Function

        '''<summary>
        '''Type-specific comparison for two values of the underlying type: 1 when equal,
        '''16 when the first is greater, 32 otherwise.
        '''</summary>
        Public Shared Function CompareSingle(ByVal left As IOperand, ByVal right As IOperand, ByVal isUnsigned As Boolean) As IOperand
            Dim leftValue As Single = If(isUnsigned, left.AsUnsigned(), left).ToSingle()
            Dim rightValue As Single = If(isUnsigned, right.AsUnsigned(), right).ToSingle()
            Dim result As Integer
            ' Equality is tested first, and the next branch uses Not (>) rather than <. A NaN
            ' operand, for which every comparison is False, therefore falls through to 32 along
            ' with the less-than case. Example: NaN against 1 gives 32, and so does 1 against NaN.
            If leftValue = rightValue Then
                result = 1
            ElseIf Not (leftValue > rightValue) Then
                result = 32
            Else
                result = 16
            End If
            Return New Int32Value(result)
        End Function

        '''<summary>
        '''Explicit conversion method from type to SByte.
        '''</summary>
        Public Overrides Function ToSByte() As SByte
            Return CSByte(Fix(_singleValue))
        End Function

        '''<summary>
        '''Explicit conversion method from type to Int16.
        '''</summary>
        Public Overrides Function ToInt16() As Short
            Return CShort(Fix(_singleValue))
        End Function

        '''<summary>
        '''Explicit conversion method from type to UInt64.
        '''</summary>
        Public Overrides Function ToUInt64() As ULong
            ' Values above -1 and below 0 truncate to 0 and convert. -1 and below do not fit in
            ' ULong and raise under the default checking.
            Return CULng(Fix(_singleValue))
        End Function

        '''<summary>
        '''Returns the System.TypeCode of this type's underlying type.
        '''</summary>
        Public Overrides Function GetTypeCode() As TypeCode
            Return TypeCode.Single
        End Function

        '''<summary>
        '''Type-specific implementation of NEG for the underlying type.
        '''</summary>
        Public Shared Function NegateSingle(ByVal operand As IOperand) As IOperand
            ' The operand is read without AsUnsigned. Negating 0 yields -0, which still compares
            ' equal to 0 in CompareSingle.
            Dim value As Single = operand.ToSingle()
            Return New SingleBox(-value)
        End Function

        '''<summary>
        '''Type-specific implementation of ADD for two values of the underlying type.
        '''</summary>
        Public Shared Function AddSingle(ByVal left As IOperand, ByVal right As IOperand, ByVal checkOverflow As Boolean, ByVal isUnsigned As Boolean) As IOperand
            Dim leftValue As Single = If(isUnsigned, left.AsUnsigned(), left).ToSingle()
            Dim rightValue As Single = If(isUnsigned, right.AsUnsigned(), right).ToSingle()
            ' Single arithmetic raises no exception: an overflowing sum becomes infinity. The
            ' result is rounded to Single precision, so 16777216 + 1 stays 16777216.
            Return New SingleBox(leftValue + rightValue)
        End Function

        '''<summary>
        '''Explicit conversion method from type to UInt32.
        '''</summary>
        Public Overrides Function ToUInt32() As UInteger
            Return CUInt(Fix(_singleValue))
        End Function

        '''<summary>
        '''Returns the System.Type of this type's underlying type.
        '''</summary>
        Public Overrides Function GetValueType() As Type
            Return GetType(Single)
        End Function

        '''<summary>
        '''Explicit conversion method from type to Boolean.
        '''</summary>
        Public Overrides Function HasValue() As Boolean
            ' Convert.ToBoolean is True for any nonzero value; both 0 and -0 give False.
            Return Convert.ToBoolean(_singleValue)
        End Function

        '''<summary>
        '''Explicit conversion method from type to Int32.
        '''</summary>
        Public Overrides Function ToInt32() As Integer
            Return CInt(Fix(_singleValue))
        End Function

        '''<summary>
        '''Type-specific implementation of DIV for two values of the underlying type.
        '''</summary>
        Public Shared Function DivideSingle(ByVal left As IOperand, ByVal right As IOperand, ByVal isUnsigned As Boolean) As IOperand
            Dim leftValue As Single = If(isUnsigned, left.AsUnsigned(), left).ToSingle()
            Dim rightValue As Single = If(isUnsigned, right.AsUnsigned(), right).ToSingle()
            ' A zero divisor raises no exception: 1 / 0 gives positive infinity, -1 / 0 negative
            ' infinity, and 0 / 0 gives NaN.
            Return New SingleBox(leftValue / rightValue)
        End Function

        '''<summary>
        '''Explicit conversion method from type to UInt16.
        '''</summary>
        Public Overrides Function ToUInt16() As UShort
            Return CUShort(Fix(_singleValue))
        End Function

        '''<summary>
        '''Returns the value of the current instance as an object.
        '''</summary>
        Public Overrides Function GetValue() As Object
            Return _singleValue
        End Function

        '''<summary>
        '''Returns a copy of the current instance.
        '''</summary>
        Public Overrides Function Clone() As IOperand
            Return New SingleBox(_singleValue)
        End Function

        Public Sub New(ByVal value As Single)
            _singleValue = value
        End Sub
    End Class

    Partial Private NotInheritable Class DoubleBox
        Inherits IConvertibleValue
        ''' <summary>
        ''' Holds a Double under the same truncation and IEEE rules as SingleBox. SetValue is
        ''' stricter, accepting only a boxed Double.
        ''' </summary>
        Private _doubleValue As Double

        '''<summary>
        '''Explicit conversion method from type to Boolean.
        '''</summary>
        Public Overrides Function HasValue() As Boolean
            Return Convert.ToBoolean(_doubleValue)
        End Function

        '''<summary>
        '''Returns the platform specific implementation for the System.UIntPtr type.
        '''</summary>
        Public Overrides Function ToNativeUInt() As UIntPtr
            Dim result As ULong
            If IntPtr.Size = 4 Then
                result = CUInt(Fix(_doubleValue))
            Else
                result = CULng(Fix(_doubleValue))
            End If
            Return New UIntPtr(result)
        End Function

        '''<summary>
        '''Type-specific implementation of ADD for two values of the underlying type.
        '''</summary>
        Public Shared Function AddDouble(ByVal left As IOperand, ByVal right As IOperand, ByVal checkOverflow As Boolean, ByVal isUnsigned As Boolean) As IOperand
            Dim leftValue As Double = If(isUnsigned, left.AsUnsigned(), left).ToDouble()
            Dim rightValue As Double = If(isUnsigned, right.AsUnsigned(), right).ToDouble()
            Return New DoubleBox(leftValue + rightValue)
        End Function

        '''<summary>
        '''Explicit conversion method from type to Int32.
        '''</summary>
        Public Overrides Function ToInt32() As Integer
            Return CInt(Fix(_doubleValue))
        End Function

        '''<summary>
        '''Returns the System.TypeCode of this type's underlying type.
        '''</summary>
        Public Overrides Function GetTypeCode() As TypeCode
            Return TypeCode.Double
        End Function

        '''<summary>
        '''Explicit conversion method from type to Single.
        '''</summary>
        Public Overrides Function ToSingle() As Single
            ' Narrowing to Single rounds to the nearest representable value and raises no error.
            ' Magnitudes beyond Single.MaxValue become infinity.
            Return CSng(_doubleValue)
        End Function

        '''<summary>
        '''Type-specific implementation of MUL for two values of the underlying type.
        '''</summary>
        Public Shared Function MultiplyDouble(ByVal left As IOperand, ByVal right As IOperand, ByVal checkOverflow As Boolean, ByVal isUnsigned As Boolean) As IOperand
            Dim leftValue As Double = If(isUnsigned, left.AsUnsigned(), left).ToDouble()
            Dim rightValue As Double = If(isUnsigned, right.AsUnsigned(), right).ToDouble()
            Return New DoubleBox(leftValue * rightValue)
        End Function

        '''<summary>
        '''Type-specific comparison for two values of the underlying type: 1 when equal,
        '''16 when the first is greater, 32 otherwise.
        '''</summary>
        Public Shared Function CompareDouble(ByVal left As IOperand, ByVal right As IOperand, ByVal isUnsigned As Boolean) As IOperand
            Dim leftValue As Double = If(isUnsigned, left.AsUnsigned(), left).ToDouble()
            Dim rightValue As Double = If(isUnsigned, right.AsUnsigned(), right).ToDouble()
            Dim result As Integer
            ' Same order as CompareSingle. Equal gives 1, greater gives 16, and both less-than and
            ' any NaN operand give 32.
            If leftValue = rightValue Then
                result = 1
            ElseIf Not (leftValue > rightValue) Then
                result = 32
            Else
                result = 16
            End If
            Return New Int32Value(result)
        End Function

        '''<summary>
        '''Explicit conversion method from type to Double.
        '''</summary>
        Public Overrides Function ToDouble() As Double
            Return _doubleValue
        End Function

        '''<summary>
        '''Returns a copy of the current instance.
        '''</summary>
        Public Overrides Function Clone() As IOperand
            Return New DoubleBox(_doubleValue)
        End Function

        '''<summary>
        '''Type-specific implementation of DIV for two values of the underlying type.
        '''</summary>
        Public Shared Function DivideDouble(ByVal left As IOperand, ByVal right As IOperand, ByVal isUnsigned As Boolean) As IOperand
            Dim leftValue As Double = If(isUnsigned, left.AsUnsigned(), left).ToDouble()
            Dim rightValue As Double = If(isUnsigned, right.AsUnsigned(), right).ToDouble()
            ' As in DivideSingle, a zero divisor yields infinity or NaN rather than an exception.
            Return New DoubleBox(leftValue / rightValue)
        End Function

        '''<summary>
        '''Type-specific implementation of SUB for two values of the underlying type.
        '''</summary>
        Public Shared Function SubtractDouble(ByVal left As IOperand, ByVal right As IOperand, ByVal checkOverflow As Boolean, ByVal isUnsigned As Boolean) As IOperand
            Dim leftValue As Double = If(isUnsigned, left.AsUnsigned(), left).ToDouble()
            Dim rightValue As Double = If(isUnsigned, right.AsUnsigned(), right).ToDouble()
            Return New DoubleBox(leftValue - rightValue)
        End Function

        '''<summary>
        '''Explicit conversion method from type to Int64.
        '''</summary>
        Public Overrides Function ToInt64() As Long
            Return CLng(Fix(_doubleValue))
        End Function

        '''<summary>
        '''Returns the value of the current instance as an object.
        '''</summary>
        Public Overrides Function GetValue() As Object
            Return _doubleValue
        End Function

        '''<summary>
        '''Explicit conversion method from type to UInt32.
        '''</summary>
        Public Overrides Function ToUInt32() As UInteger
            Return CUInt(Fix(_doubleValue))
        End Function

        '''<summary>
        '''Explicit conversion method from type to character.
        '''</summary>
        Public Overrides Function ToChar() As Char
            Return ChrW(CUShort(Fix(_doubleValue)))
        End Function

        '''<summary>
        '''Explicit conversion method from type to Byte.
        '''</summary>
        Public Overrides Function ToByte() As Byte
            Return CByte(Fix(_doubleValue))
        End Function

        '''<summary>
        '''Explicit conversion method from type to Int16.
        '''</summary>
        Public Overrides Function ToInt16() As Short
            Return CShort(Fix(_doubleValue))
        End Function

        '''<summary>
        '''Returns the platform specific implementation for the System.IntPtr type.
        '''</summary>
        Public Overrides Function ToNativeInt() As IntPtr
            Dim result As Long
            If IntPtr.Size <> 4 Then
                result = CLng(Fix(_doubleValue))
            Else
                result = CInt(Fix(_doubleValue))
            End If
            Return New IntPtr(result)
        End Function

        '''<summary>
        '''Explicit conversion method from type to SByte.
        '''</summary>
        Public Overrides Function ToSByte() As SByte
            Return CSByte(Fix(_doubleValue))
        End Function

        '''<summary>
        '''Explicit conversion method from type to UInt16.
        '''</summary>
        Public Overrides Function ToUInt16() As UShort
            Return CUShort(Fix(_doubleValue))
        End Function

        '''<summary>
        '''Explicit conversion method from type to UInt64.
        '''</summary>
        Public Overrides Function ToUInt64() As ULong
            Return CULng(Fix(_doubleValue))
        End Function

        '''<summary>
        '''Type-specific implementation of NEG for the underlying type.
        '''</summary>
        Public Shared Function NegateDouble(ByVal operand As IOperand) As IOperand
            Dim value As Double = operand.ToDouble()
            Return New DoubleBox(-value)
        End Function

        '''<summary>
        '''Sets the value of this type-specific representation to that of the object in a
        '''generic type.
        '''</summary>
        Public Overrides Sub SetValue(ByVal value As Object)
            ' DirectCast unboxes only a boxed Double. A boxed Single, Integer or String raises
            ' InvalidCastException, unlike SingleBox.SetValue, which converts through
            ' Convert.ToSingle.
            _doubleValue = DirectCast(value, Double)
        End Sub

        Public Sub New(ByVal value As Double)
            _doubleValue = value
        End Sub
    End Class

    Partial Private NotInheritable Class StringBox
        Inherits IConvertibleValue
        ''' <summary>
        ''' Holds a string or Nothing. Nothing is a distinct state, reported as False by HasValue.
        ''' </summary>
        Private _stringValue As String

        '''<summary>
        '''Returns the string representation of the current instance.
        '''</summary>
        Public Overrides Function ToString() As String
            ' Returns Nothing when the box holds no string.
            Return _stringValue
        End Function

        '''<summary>
        '''Returns the value of the current instance as an object.
        '''</summary>
        Public Overrides Function GetValue() As Object
            Return _stringValue
        End Function

        '''<summary>
        '''Returns the System.Type of this type's underlying type.
        '''</summary>
        Public Overrides Function GetValueType() As Type
            Return GetType(String)
        End Function

        '''<summary>
        '''Sets the value of this type-specific representation to that of the object in a
        '''generic type.
        '''</summary>
        Public Overrides Sub SetValue(ByVal value As Object)
            Dim text As String
            If value Is Nothing Then
                ' Nothing is kept as Nothing rather than passed to Convert.ToString, which would
                ' turn it into String.Empty. HasValue relies on the difference.
                text = Nothing
            Else
                text = Convert.ToString(value)
            End If
            _stringValue = text
        End Sub

        '''<summary>
        '''Returns the System.TypeCode of this type's underlying type.
        '''</summary>
        Public Overrides Function GetTypeCode() As TypeCode
            Return TypeCode.Object
        End Function

        '''<summary>
        '''Returns a copy of the current instance.
        '''</summary>
        Public Overrides Function Clone() As IOperand
            Return New StringBox(_stringValue)
        End Function

        '''<summary>
        '''Returns whether the current instance holds a string.
        '''</summary>
        Public Overrides Function HasValue() As Boolean
            ' True for any string that is not Nothing, whatever its content; only Nothing gives
            ' False.
            Return _stringValue IsNot Nothing
        End Function

        Public Sub New(ByVal value As String)
            _stringValue = value
        End Sub
    End Class

    Partial Private NotInheritable Class Int16Box
        Inherits IOperand
        ''' <summary>
        ''' Holds a Short. Narrower and unsigned targets keep the low bits instead of checking the
        ''' range.
        ''' </summary>
        Private _shortValue As Short

        '''<summary>
        '''Returns a copy of the current instance.
        '''</summary>
        Public Overrides Function Clone() As IOperand
            Return New Int16Box(_shortValue)
        End Function

        '''<summary>
        '''Explicit conversion method from type to Int16.
        '''</summary>
        Public Overrides Function ToInt16() As Short
            Return _shortValue
        End Function

        '''<summary>
        '''Explicit conversion method from type to Byte.
        '''</summary>
        Public Overrides Function ToByte() As Byte
            ' Keeps the low 8 bits. The mask limits the value to 0 to 255, so CByte cannot
            ' overflow. Example: -1 gives 255.
            Return CByte(_shortValue And &HFF)
        End Function

        '''<summary>
        '''Explicit conversion method from type to Int32.
        '''</summary>
        Public Overrides Function ToInt32() As Integer
            Return _shortValue
        End Function

        '''<summary>
        '''Explicit conversion method from type to UInt16.
        '''</summary>
        Public Overrides Function ToUInt16() As UShort
            ' The Short is sign-extended to Integer and then masked, so -1 gives 65535 instead of
            ' raising.
            Return CUShort(_shortValue And &HFFFF)
        End Function

        '''<summary>
        '''Returns the value of the current instance as an object.
        '''</summary>
        Public Overrides Function GetValue() As Object
            Return _shortValue
        End Function

        '''<summary>
        '''Sets the value of this type-specific representation to that of the object in a
        '''generic type.
        '''</summary>
        Public Overrides Sub SetValue(ByVal value As Object)
            _shortValue = Convert.ToInt16(value)
        End Sub

        '''<summary>
        '''Explicit conversion method from type to UInt32.
        '''</summary>
        Public Overrides Function ToUInt32() As UInteger
            ' Masking with a Long keeps the two's-complement bits: -1 gives 4294967295.
            Return CUInt(_shortValue And &HFFFFFFFFL)
        End Function

        '''<summary>
        '''Explicit conversion method from type to SByte.
        '''</summary>
        Public Overrides Function ToSByte() As SByte
            ' Shifting the low byte to the top of an Integer and arithmetically back down
            ' sign-extends bit 7. That yields -128 to 127, so CSByte cannot overflow. Example: 200
            ' gives -56, and &H1234 gives 52.
            Return CSByte((CInt(_shortValue) << 24) >> 24)
        End Function

        '''<summary>
        '''Returns the value of the current instance as a 32-bit integer value.
        '''</summary>
        Public Overrides Function ToIntBox() As IConvertibleValue
            ' Goes through ToInt32, so the Int32Value holds the sign-extended value.
            Return New Int32Value(ToInt32())
        End Function

        Public Sub New(ByVal value As Short)
            _shortValue = value
        End Sub
    End Class

    Partial Private NotInheritable Class UInt16Box
        Inherits IOperand
        ''' <summary>
        ''' Holds a UShort. Signed targets reinterpret the low bits, so values above the signed
        ''' maximum turn negative.
        ''' </summary>
        Private _ushortValue As UShort

        '''<summary>
        '''Explicit conversion method from type to Byte.
        '''</summary>
        Public Overrides Function ToByte() As Byte
            ' Keeps the low 8 bits: 300 gives 44.
            Return CByte(_ushortValue And &HFF)
        End Function

        '''<summary>
        '''Returns the value of the current instance as a 32-bit integer value.
        '''</summary>
        Public Overrides Function ToIntBox() As IConvertibleValue
            Return New Int32Value(ToInt32())
        End Function

        '''<summary>
        '''Explicit conversion method from type to UInt16.
        '''</summary>
        Public Overrides Function ToUInt16() As UShort
            Return _ushortValue
        End Function

        '''<summary>
        '''Sets the value of this type-specific representation to that of the object in a
        '''generic type.
        '''</summary>
        Public Overrides Sub SetValue(ByVal value As Object)
            _ushortValue = Convert.ToUInt16(value)
        End Sub

        '''<summary>
        '''Explicit conversion method from type to Int32.
        '''</summary>
        Public Overrides Function ToInt32() As Integer
            ' Zero-extended, so values 32768 to 65535 stay positive, unlike in ToInt16.
            Return _ushortValue
        End Function

        '''<summary>
        '''Explicit conversion method from type to SByte.
        '''</summary>
        Public Overrides Function ToSByte() As SByte
            ' Same byte sign-extension as Int16Box.ToSByte: 255 gives -1, and 384 gives -128.
            Return CSByte((CInt(_ushortValue) << 24) >> 24)
        End Function

        '''<summary>
        '''Returns the value of the current instance as an object.
        '''</summary>
        Public Overrides Function GetValue() As Object
            Return _ushortValue
        End Function

        '''<summary>
        '''Explicit conversion method from type to Int16.
        '''</summary>
        Public Overrides Function ToInt16() As Short
            ' Reinterprets the 16 bits as signed: 65535 gives -1, and 32768 gives -32768.
            Return CShort((CInt(_ushortValue) << 16) >> 16)
        End Function

        '''<summary>
        '''Explicit conversion method from type to UInt32.
        '''</summary>
        Public Overrides Function ToUInt32() As UInteger
            Return _ushortValue
        End Function

        '''<summary>
        '''Returns a copy of the current instance.
        '''</summary>
        Public Overrides Function Clone() As IOperand
            Return New UInt16Box(_ushortValue)
        End Function

        Public Sub New(ByVal value As UShort)
            _ushortValue = value
        End Sub
    End Class

    Partial Private NotInheritable Class BoolBox
        Inherits IOperand
        ''' <summary>
        ''' Holds a Boolean; numeric views use 0 and 1.
        ''' </summary>
        Private _boolValue As Boolean

        '''<summary>
        '''Sets the value of this type-specific representation to that of the object in a
        '''generic type.
        '''</summary>
        Public Overrides Sub SetValue(ByVal value As Object)
            ' Convert.ToBoolean treats nonzero numbers as True and accepts the strings True and
            ' False in any letter case. Other strings raise FormatException.
            _boolValue = Convert.ToBoolean(value)
        End Sub

        '''<summary>
        '''Returns a copy of the current instance.
        '''</summary>
        Public Overrides Function Clone() As IOperand
            Return New BoolBox(_boolValue)
        End Function

        '''<summary>
        '''Explicit conversion method from type to Int32.
        '''</summary>
        Public Overrides Function ToInt32() As Integer
            ' True maps to 1, not to the -1 that CInt(True) gives in Visual Basic. ToIntBox relies
            ' on this.
            If Not _boolValue Then
                Return 0
            End If
            Return 1
        End Function

        '''<summary>
        '''Returns the value of the current instance as an object.
        '''</summary>
        Public Overrides Function GetValue() As Object
            Return _boolValue
        End Function

        '''<summary>
        '''Returns the value of the current instance as a 32-bit integer value.
        '''</summary>
        Public Overrides Function ToIntBox() As IConvertibleValue
            Return New Int32Value(ToInt32())
        End Function

        Public Sub New(ByVal value As Boolean)
            _boolValue = value
        End Sub
    End Class

    ''' <summary>
    ''' Holds a Char and converts through its UTF-16 code unit, following the same low-bit rules as
    ''' the integer boxes.
    ''' </summary>
    Private NotInheritable Class CharBox
        Inherits IOperand
        Private _charValue As Char

        '''<summary>
        '''Explicit conversion method from type to UInt32.
        '''</summary>
        Public Overrides Function ToUInt32() As UInteger
            ' AscW returns the UTF-16 code unit, 0 to 65535, so this is a zero extension.
            Return CUInt(AscW(_charValue))
        End Function

        '''<summary>
        '''Explicit conversion method from type to UInt16.
        '''</summary>
        Public Overrides Function ToUInt16() As UShort
            Return CUShort(AscW(_charValue))
        End Function

        '''<summary>
        '''Explicit conversion method from type to SByte.
        '''</summary>
        Public Overrides Function ToSByte() As SByte
            ' Keeps the low byte as signed: U+00FF gives -1, and U+0141 gives 65.
            Return CSByte((AscW(_charValue) << 24) >> 24)
        End Function

        '''<summary>
        '''Explicit conversion method from type to Byte.
        '''</summary>
        Public Overrides Function ToByte() As Byte
            Return CByte(AscW(_charValue) And &HFF)
        End Function

        '''<summary>
        '''Returns the value of the current instance as an object.
        '''</summary>
        Public Overrides Function GetValue() As Object
            Return _charValue
        End Function

        '''<summary>
        '''Returns the value of the current instance as a 32-bit integer value.
        '''</summary>
        Public Overrides Function ToIntBox() As IConvertibleValue
            Return New Int32Value(ToInt32())
        End Function

        '''<summary>
        '''Explicit conversion method from type to Int16.
        '''</summary>
        Public Overrides Function ToInt16() As Short
            ' Reinterprets the code unit as signed 16 bits: U+FFFF gives -1, and U+8000 gives
            ' -32768.
            Return CShort((AscW(_charValue) << 16) >> 16)
        End Function

        '''<summary>
        '''Sets the value of this type-specific representation to that of the object in a
        '''generic type.
        '''</summary>
        Public Overrides Sub SetValue(ByVal value As Object)
            ' Convert.ToChar accepts a Char, a one-character string or an integer from 0 to 65535.
            ' Longer strings and out-of-range numbers raise.
            _charValue = Convert.ToChar(value)
        End Sub

        '''<summary>
        '''Explicit conversion method from type to Int32.
        '''</summary>
        Public Overrides Function ToInt32() As Integer
            Return AscW(_charValue)
        End Function

        '''<summary>
        '''Returns a copy of the current instance.
        '''</summary>
        Public Overrides Function Clone() As IOperand
            Return New CharBox(_charValue)
        End Function

        Public Sub New(ByVal value As Char)
            _charValue = value
        End Sub
    End Class

    ''' <summary>
    ''' Holds a Byte. Unsigned and wider signed targets zero-extend, while SByte reinterprets the
    ''' bits.
    ''' </summary>
    Private NotInheritable Class ByteBox
        Inherits IOperand
        Private _byteValue As Byte

        '''<summary>
        '''Returns a copy of the current instance.
        '''</summary>
        Public Overrides Function Clone() As IOperand
            Return New ByteBox(_byteValue)
        End Function

        '''<summary>
        '''Returns the System.Type of this type's underlying type.
        '''</summary>
        Public Overrides Function GetValueType() As Type
            Return GetType(Byte)
        End Function

        '''<summary>
        '''Explicit conversion method from type to Int32.
        '''</summary>
        Public Overrides Function ToInt32() As Integer
            Return _byteValue
        End Function

        '''<summary>
        '''Explicit conversion method from type to SByte.
        '''</summary>
        Public Overrides Function ToSByte() As SByte
            ' Reinterprets the byte as signed: 255 gives -1, 128 gives -128, and 127 stays 127.
            Return CSByte((CInt(_byteValue) << 24) >> 24)
        End Function

        '''<summary>
        '''Explicit conversion method from type to UInt32.
        '''</summary>
        Public Overrides Function ToUInt32() As UInteger
            Return _byteValue
        End Function

        '''<summary>
        '''Explicit conversion method from type to Byte.
        '''</summary>
        Public Overrides Function ToByte() As Byte
            Return _byteValue
        End Function

        '''<summary>
        '''Sets the value of this type-specific representation to that of the object in a
        '''generic type.
        '''</summary>
        Public Overrides Sub SetValue(ByVal value As Object)
            _byteValue = Convert.ToByte(value)
        End Sub

        '''<summary>
        '''Returns the value of the current instance as an object.
        '''</summary>
        Public Overrides Function GetValue() As Object
            Return _byteValue
        End Function

        '''<summary>
        '''Explicit conversion method from type to Int16.
        '''</summary>
        Public Overrides Function ToInt16() As Short
            Return _byteValue
        End Function

        '''<summary>
        '''Returns the value of the current instance as a 32-bit integer value.
        '''</summary>
        Public Overrides Function ToIntBox() As IConvertibleValue
            Return New Int32Value(ToInt32())
        End Function

        '''<summary>
        '''Explicit conversion method from type to UInt16.
        '''</summary>
        Public Overrides Function ToUInt16() As UShort
            Return _byteValue
        End Function

        Public Sub New(ByVal value As Byte)
            _byteValue = value
        End Sub
    End Class

    Partial Private NotInheritable Class SByteBox
        Inherits IOperand
        ''' <summary>
        ''' Holds an SByte. Unsigned targets take the two's-complement bits, and Int32 sign-extends.
        ''' </summary>
        Private _sbyteValue As SByte

        '''<summary>
        '''Explicit conversion method from type to UInt32.
        '''</summary>
        Public Overrides Function ToUInt32() As UInteger
            ' Masking with a Long keeps the two's-complement bits: -1 gives 4294967295, and -128
            ' gives 4294967168.
            Return CUInt(_sbyteValue And &HFFFFFFFFL)
        End Function

        '''<summary>
        '''Explicit conversion method from type to UInt16.
        '''</summary>
        Public Overrides Function ToUInt16() As UShort
            ' Sign-extends to Integer and then masks, so -1 gives 65535 and -128 gives 65408.
            Return CUShort(_sbyteValue And &HFFFF)
        End Function

        '''<summary>
        '''Returns the value of the current instance as an object.
        '''</summary>
        Public Overrides Function GetValue() As Object
            Return _sbyteValue
        End Function

        '''<summary>
        '''Explicit conversion method from type to Int32.
        '''</summary>
        Public Overrides Function ToInt32() As Integer
            ' Widening sign-extends, so ToIntBox keeps -128 as -128.
            Return _sbyteValue
        End Function

        '''<summary>
        '''Returns the value of the current instance as a 32-bit integer value.
        '''</summary>
        Public Overrides Function ToIntBox() As IConvertibleValue
            Return New Int32Value(ToInt32())
        End Function
    End Class

End Class
