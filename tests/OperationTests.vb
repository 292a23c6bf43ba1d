''' <summary>
''' Drives the NumericOps arithmetic, bitwise, shift, comparison and pointer operations with
''' operands built by small factory helpers, asserting the kind and value of each result. Add,
''' Subtract and Multiply take a checked flag, which turns wraparound into OverflowException, then
''' an unsigned flag that reads integer operands as unsigned; Divide, Remainder, Compare and
''' ShiftRight take only the unsigned one. Cases cover range-limit wraparound, division by zero,
''' IEEE infinities and NaN, mixed-kind promotion, pointer offsets and refused kinds.
''' </summary>
Public Class OperationTests

    Private Shared Function I(ByVal value As Integer) As NumericOps.IOperand
        Return NumericOps.Create(value, GetType(Integer))
    End Function

    Private Shared Function L(ByVal value As Long) As NumericOps.IOperand
        Return NumericOps.Create(value, GetType(Long))
    End Function

    Private Shared Function D(ByVal value As Double) As NumericOps.IOperand
        Return NumericOps.Create(value, GetType(Double))
    End Function

    ''' <summary>
    ''' Visual Basic has no pointer syntax, so an Integer* operand is made by calling
    ''' Reflection.Pointer.Box through reflection, passing the address as an IntPtr.
    ''' </summary>
    Private Shared Function PointerAt(ByVal address As Long) As NumericOps.IOperand
        Dim pointerType As Type = GetType(Integer).MakePointerType()
        Dim boxed As Object = GetType(Reflection.Pointer).GetMethod("Box").Invoke(Nothing, New Object() {New IntPtr(address), pointerType})
        Return NumericOps.Create(boxed, pointerType)
    End Function

    <Fact>
    Public Sub IntegerArithmeticWrapsOrRaisesWhenChecked()
        ' Unchecked Int32.MaxValue + 1 wraps to MinValue and checked raises; read unsigned, -1 is
        ' 4294967295, so adding 1 wraps to 0 unchecked and overflows checked.
        Assert.Equal(Integer.MinValue, NumericOps.Add(I(Integer.MaxValue), I(1), False, False).ToInt32())
        Assert.Throws(Of OverflowException)(Function() NumericOps.Add(I(Integer.MaxValue), I(1), True, False))
        Assert.Equal(0, NumericOps.Add(I(-1), I(1), False, True).ToInt32())
        Assert.Throws(Of OverflowException)(Function() NumericOps.Add(I(-1), I(1), True, True))
        Assert.Equal(Integer.MaxValue, NumericOps.Subtract(I(Integer.MinValue), I(1), False, False).ToInt32())
        Assert.Throws(Of OverflowException)(Function() NumericOps.Subtract(I(Integer.MinValue), I(1), True, False))
        ' Unsigned 1 - 3 wraps to 2^32 - 2 = 4294967294 and raises when checked; 65536 * 65536 is
        ' 2^32, whose low 32 bits are 0.
        Assert.Equal(4294967294UI, NumericOps.Subtract(I(1), I(3), False, True).ToUInt32())
        Assert.Throws(Of OverflowException)(Function() NumericOps.Subtract(I(1), I(3), True, True))
        Assert.Equal(0, NumericOps.Multiply(I(65536), I(65536), False, False).ToInt32())
        Assert.Throws(Of OverflowException)(Function() NumericOps.Multiply(I(65536), I(65536), True, True))
        Assert.Equal(Long.MinValue, NumericOps.Add(L(Long.MaxValue), L(1), False, False).ToInt64())
        Assert.Throws(Of OverflowException)(Function() NumericOps.Add(L(Long.MaxValue), L(1), True, False))
        Assert.Equal(1L, NumericOps.Add(L(-1), L(2), False, True).ToInt64())
        Assert.Equal(-2L, NumericOps.Subtract(L(1), L(3), False, True).ToInt64())
        Assert.Equal(-2L, NumericOps.Multiply(L(-1), L(2), False, False).ToInt64())
        ' Read unsigned, Long -1 is 2^64 - 1, so doubling it overflows when checked even though
        ' the unchecked signed product is just -2.
        Assert.Throws(Of OverflowException)(Function() NumericOps.Multiply(L(-1), L(2), True, True))
    End Sub

    <Fact>
    Public Sub DivideAndRemainderTruncateReadUnsignedAndRefuseZero()
        ' Division truncates toward zero, so 7 / -2 is -3 and -7 mod 2 is -1; unsigned, -1 is
        ' 4294967295, which halves to 2147483647 and leaves 5 modulo 10.
        Assert.Equal(-3, NumericOps.Divide(I(7), I(-2), False).ToInt32())
        Assert.Equal(Integer.MaxValue, NumericOps.Divide(I(-1), I(2), True).ToInt32())
        Assert.Equal(-1, NumericOps.Remainder(I(-7), I(2), False).ToInt32())
        Assert.Equal(5, NumericOps.Remainder(I(-1), I(10), True).ToInt32())
        Assert.Equal(Long.MaxValue, NumericOps.Divide(L(-1), L(2), True).ToInt64())
        Assert.Equal(5L, NumericOps.Remainder(L(-1), L(10), True).ToInt64())
        ' A zero integer divisor raises DivideByZeroException whichever way the unsigned flag is
        ' set.
        Assert.Throws(Of DivideByZeroException)(Function() NumericOps.Divide(I(1), I(0), False))
        Assert.Throws(Of DivideByZeroException)(Function() NumericOps.Remainder(I(1), I(0), True))
        Assert.Throws(Of DivideByZeroException)(Function() NumericOps.Divide(L(1), L(0), True))
    End Sub

    <Fact>
    Public Sub NegateKeepsMinValue()
        Assert.Equal(-5, NumericOps.Negate(I(5)).ToInt32())
        ' MinValue has no positive counterpart, so negating it wraps back to MinValue instead of
        ' raising.
        Assert.Equal(Integer.MinValue, NumericOps.Negate(I(Integer.MinValue)).ToInt32())
        Assert.Equal(Long.MinValue, NumericOps.Negate(L(Long.MinValue)).ToInt64())
        Assert.Equal(-2.5, NumericOps.Negate(D(2.5)).ToDouble())
    End Sub

    <Fact>
    Public Sub BitwiseOperations()
        Assert.Equal(8, NumericOps.And(I(12), I(10)).ToInt32())
        Assert.Equal(14, NumericOps.Or(I(12), I(10)).ToInt32())
        Assert.Equal(6, NumericOps.Xor(I(12), I(10)).ToInt32())
        Assert.Equal(-1, NumericOps.Not(I(0)).ToInt32())
        Assert.Equal(8L, NumericOps.And(L(12), L(10)).ToInt64())
        Assert.Equal(&H10000000AL, NumericOps.Or(L(&H100000000L), L(10)).ToInt64())
        Assert.Equal(6L, NumericOps.Xor(L(12), L(10)).ToInt64())
        Assert.Equal(-1L, NumericOps.Not(L(0)).ToInt64())
    End Sub

    <Fact>
    Public Sub ShiftsMaskTheCountAndRightShiftFollowsSignedness()
        ' Shift counts are masked to the operand width: 33 And 31 is 1 and 65 And 63 is 1, so both
        ' shifts move 1 by one place and give 2.
        Assert.Equal(2, NumericOps.ShiftLeft(I(1), I(33)).ToInt32())
        Assert.Equal(2L, NumericOps.ShiftLeft(L(1), I(65)).ToInt64())
        Assert.Equal(-4, NumericOps.ShiftRight(I(-8), I(1), False).ToInt32())
        ' Unsigned right shift fills with zeros: -8 is &HFFFFFFF8, the count 33 masks to 1,
        ' leaving &H7FFFFFFC; the signed shift keeps the sign, so -8 gives -4.
        Assert.Equal(&H7FFFFFFC, NumericOps.ShiftRight(I(-8), I(33), True).ToInt32())
        Assert.Equal(-1L, NumericOps.ShiftRight(L(-1), I(60), False).ToInt64())
        ' Shifting -1L right by 60 stays -1 when signed, but unsigned leaves only the low four
        ' bits set, which is 15.
        Assert.Equal(15L, NumericOps.ShiftRight(L(-1), I(60), True).ToInt64())
    End Sub

    <Fact>
    Public Sub FloatingArithmeticFollowsIeeeAndReadsUnsignedOperandsUnsigned()
        Dim one As NumericOps.IOperand = NumericOps.Create(1.0F, GetType(Single))
        Dim zero As NumericOps.IOperand = NumericOps.Create(0.0F, GetType(Single))
        ' Floating division by zero gives an infinity carrying the dividend's sign, and infinity
        ' minus infinity or 0 / 0 gives NaN; none of these raise.
        Assert.Equal(Single.PositiveInfinity, NumericOps.Divide(one, zero, False).ToSingle())
        Assert.True(Single.IsNaN(NumericOps.Subtract(NumericOps.Divide(one, zero, False), NumericOps.Divide(one, zero, False), False, False).ToSingle()))
        Assert.Equal(Double.NegativeInfinity, NumericOps.Divide(D(-1), D(0), False).ToDouble())
        Assert.True(Double.IsNaN(NumericOps.Divide(D(0), D(0), False).ToDouble()))
        ' The checked flag does not affect floating results: Double.MaxValue * 2 becomes infinity
        ' instead of raising.
        Assert.Equal(Double.PositiveInfinity, NumericOps.Multiply(D(Double.MaxValue), D(2), True, False).ToDouble())
        ' With a floating partner, the unsigned flag makes an integer -1 count as 4294967295; as a
        ' Single that rounds to 4294967296 because Single keeps only 24 significant bits.
        Assert.Equal(4294967295.0, NumericOps.Add(I(-1), D(0), False, True).ToDouble())
        Assert.Equal(-1.0, NumericOps.Add(I(-1), D(0), False, False).ToDouble())
        Assert.Equal(4294967296.0F, NumericOps.Add(I(-1), zero, False, True).ToSingle())
        ' A Short -1 is read as its 32-bit value, so unsigned it is 4294967295 and not 65535.
        Assert.Equal(4294967295.0, NumericOps.Add(NumericOps.Create(CShort(-1), GetType(Short)), D(0), False, True).ToDouble())
    End Sub

    <Fact>
    Public Sub CompareGivesOneForEqualThirtyTwoForLessSixteenForGreater()
        ' Compare encodes its result as 1 for equal, 32 for less and 16 for greater; read
        ' unsigned, -1 is the larger value.
        Assert.Equal(1, NumericOps.Compare(I(3), I(3), False).ToInt32())
        Assert.Equal(32, NumericOps.Compare(I(-1), I(1), False).ToInt32())
        Assert.Equal(16, NumericOps.Compare(I(-1), I(1), True).ToInt32())
        Assert.Equal(16, NumericOps.Compare(L(-1), L(1), True).ToInt32())
        ' A NaN on either side yields 32, so unordered pairs compare as less.
        Assert.Equal(32, NumericOps.Compare(D(Double.NaN), D(1), False).ToInt32())
        Assert.Equal(32, NumericOps.Compare(D(1), D(Double.NaN), False).ToInt32())
        Assert.Equal(16, NumericOps.Compare(D(2), I(1), False).ToInt32())
        Dim thing As New Object()
        ' Object operands compare by reference: the same instance is equal, and a different
        ' instance gives 32.
        Assert.Equal(1, NumericOps.Compare(NumericOps.Create(thing, GetType(Object)), NumericOps.Create(thing, GetType(Object)), False).ToInt32())
        Assert.Equal(32, NumericOps.Compare(NumericOps.Create(thing, GetType(Object)), NumericOps.Create(New Object(), GetType(Object)), False).ToInt32())
        ' A pointer compares with an integer by its address: 0x1000 equals 4096 and is greater
        ' than 8.
        Assert.Equal(1, NumericOps.Compare(PointerAt(&H1000), L(&H1000), False).ToInt32())
        Assert.Equal(16, NumericOps.Compare(PointerAt(&H1000), L(8), True).ToInt32())
    End Sub

    <Fact>
    Public Sub PointerArithmeticKeepsThePointerTypeAndWrapsUnlessChecked()
        ' Adding an integer offset keeps the Integer* type and adds the offset unscaled, 0x1000 +
        ' 8 = 0x1008, regardless of the 4-byte element size.
        Dim moved As NumericOps.IOperand = NumericOps.Add(PointerAt(&H1000), I(8), False, False)
        Assert.Equal(GetType(Integer).MakePointerType(), moved.GetValueType())
        Assert.Equal(&H1008L, moved.ToInt64())
        Dim back As NumericOps.IOperand = NumericOps.Subtract(moved, I(8), False, False)
        Assert.Equal(GetType(Integer).MakePointerType(), back.GetValueType())
        Assert.Equal(&H1000L, back.ToInt64())
        ' Unchecked, Long.MaxValue + 1 wraps to Long.MinValue; checked and unsigned it is 2^63 and
        ' fits, while checked signed raises.
        Assert.Equal(Long.MinValue, NumericOps.Add(PointerAt(Long.MaxValue), I(1), False, False).ToInt64())
        Assert.Equal(-&H1000L, NumericOps.Subtract(PointerAt(&H1000), I(&H2000), False, True).ToInt64())
        Assert.Equal(&H8000000000000000UL, NumericOps.Add(PointerAt(Long.MaxValue), I(1), True, True).ToUInt64())
        Assert.Throws(Of OverflowException)(Function() NumericOps.Add(PointerAt(Long.MaxValue), I(1), True, False))
    End Sub

    <Fact>
    Public Sub MixedKindsTakeTheWiderKind()
        ' Mixed operands take the wider kind: Int32 with Int64 gives Int64, a Short (held as
        ' Int32) with Int32 gives Int32, and Int64 with Double gives Double.
        Dim sum As NumericOps.IOperand = NumericOps.Add(I(1), L(Long.MaxValue - 1), False, False)
        Assert.Equal(TypeCode.Int64, sum.GetTypeCode())
        Assert.Equal(Long.MaxValue, sum.ToInt64())
        Dim small As NumericOps.IOperand = NumericOps.Add(NumericOps.Create(CShort(-1), GetType(Short)), I(1), False, False)
        Assert.Equal(TypeCode.Int32, small.GetTypeCode())
        Assert.Equal(0, small.ToInt32())
        Assert.Equal(TypeCode.Double, NumericOps.Multiply(L(2), D(0.5), False, False).GetTypeCode())
    End Sub

    <Fact>
    Public Sub KindsWithoutAFunctionRaiseInvalidOperation()
        ' Operation and kind pairs with no implementation raise InvalidOperationException:
        ' remainder on Double, And on Single, shifting a Double, and multiplying a String or a
        ' pointer.
        Assert.Throws(Of InvalidOperationException)(Function() NumericOps.Remainder(D(1), D(2), False))
        Dim one As NumericOps.IOperand = NumericOps.Create(1.0F, GetType(Single))
        Assert.Throws(Of InvalidOperationException)(Function() NumericOps.And(one, one))
        Assert.Throws(Of InvalidOperationException)(Function() NumericOps.ShiftLeft(D(1), I(1)))
        Assert.Throws(Of InvalidOperationException)(Function() NumericOps.Multiply(NumericOps.Create("2", GetType(String)), I(1), False, False))
        Assert.Throws(Of InvalidOperationException)(Function() NumericOps.Multiply(PointerAt(&H1000), I(1), False, False))
    End Sub

End Class
