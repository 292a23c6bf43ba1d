''' <summary>
''' Exercises NumericOps.Create across value kinds: each test wraps a value under a declared type,
''' then reads it back through GetValue, the typed accessors, ConvertTo, Clone or FieldOf and
''' asserts what that kind yields. PointS is a plain struct, Shade is an Integer enum with a
''' negative member, and Wide is a UInteger enum whose single member has the top bit set, so struct
''' copying, enum widening and unsigned bit handling can all be checked. The tests share no state;
''' each builds its own operands.
''' </summary>
Public Structure PointS
    Public X As Integer
    Public Y As Integer
    Public Name As String
End Structure

Public Enum Shade As Integer
    Dark = -1
    Light = 2
End Enum

Public Enum Wide As UInteger
    Top = &H80000000UI
End Enum

Public Class CreateTests

    <Fact>
    Public Sub WrapsEachKindAndReadsItBack()
        Dim i = NumericOps.Create(42, GetType(Integer))
        Assert.Equal(Of Object)(42, i.GetValue())
        Assert.Equal(42L, i.ToInt64())
        Dim s = NumericOps.Create(CShort(-2), GetType(Short))
        Assert.Equal(Of Object)(CShort(-2), s.GetValue())
        ' A Short operand reports TypeCode.Int32, so small integers are handled in the 32-bit kind
        ' while GetValue still returns the original Short.
        Assert.Equal(-2, s.ToInt32())
        Assert.Equal(TypeCode.Int32, s.GetTypeCode())
        Dim c = NumericOps.Create("A"c, GetType(Char))
        Assert.Equal(Of Object)("A"c, c.GetValue())
        Assert.Equal(65, c.ToInt32())
        ' Wrapping the Integer 12 as String stores the text "12", yet ToInt32 reads it back as the
        ' number 12.
        Dim text = NumericOps.Create(12, GetType(String))
        Assert.Equal(Of Object)("12", text.GetValue())
        Assert.Equal(12, text.ToInt32())
        Assert.True(text.HasValue())
        Dim e = NumericOps.Create(Shade.Light, GetType(Shade))
        Assert.Equal(Of Object)(Shade.Light, e.GetValue())
        Assert.Equal(GetType(Shade), e.GetValueType())
        Assert.Equal(2.0, e.ToDouble())
        Dim p = NumericOps.Create(New IntPtr(&H1000), GetType(IntPtr))
        Assert.Equal(Of Object)(New IntPtr(&H1000), p.GetValue())
        Assert.Equal(4096L, p.ToInt64())
        Dim point = New PointS With {.X = 3, .Y = 4}
        Dim st = NumericOps.Create(point, GetType(PointS))
        Assert.Equal(Of Object)(point, st.GetValue())
        Assert.Equal(TypeCode.Object, st.GetTypeCode())
        Dim o = NumericOps.Create(5L, GetType(Object))
        Assert.Equal(5, o.ToInt32())
    End Sub

    <Fact>
    Public Sub ConversionsFollowEachClassRules()
        ' &H18000L is 98304; keeping its low 16 bits leaves &H8000, which as a Short is -32768.
        Assert.Equal(CShort(-32768), NumericOps.Create(&H18000L, GetType(Long)).ToInt16())
        Assert.Equal(CByte(255), NumericOps.Create(CShort(-1), GetType(Short)).ToByte())
        ' Single to Int32 truncates toward zero, so 2.7 gives 2, but 1.0E+10 lies beyond Int32
        ' range and raises OverflowException.
        Dim truncated = NumericOps.Create(2.7F, GetType(Single))
        Assert.Equal(2, truncated.ToInt32())
        Assert.Throws(Of OverflowException)(Function() NumericOps.Create(1.0E+10F, GetType(Single)).ToInt32())
        Dim big = NumericOps.Create(300L, GetType(Long))
        ' ConvertTo is range-checked: 300 fits a Short but not a Byte, and a floating target is
        ' refused with ArgumentException instead of being converted.
        Assert.Equal(300S, big.ConvertTo(GetType(Short), False))
        Assert.Throws(Of OverflowException)(Function() big.ConvertTo(GetType(Byte), False))
        Assert.Throws(Of ArgumentException)(Function() big.ConvertTo(GetType(Single), False))
    End Sub

    <Fact>
    Public Sub StructCloneIsIndependentWhileArrayCloneSharesTheArray()
        Dim original = NumericOps.Create(New PointS With {.X = 3, .Y = 4, .Name = "p"}, GetType(PointS))
        Dim copy = original.Clone()
        Assert.Equal(Of Object)(New PointS With {.X = 3, .Y = 4, .Name = "p"}, copy.GetValue())
        ' Writing X through FieldOf on the original must leave the clone at 3, showing that Clone
        ' copies the struct value instead of sharing it.
        NumericOps.FieldOf(original, GetType(PointS).GetField("X")).SetValue(9)
        Assert.Equal(9, DirectCast(original.GetValue(), PointS).X)
        Assert.Equal(3, DirectCast(copy.GetValue(), PointS).X)
        Dim numbers = New Integer() {1, 2}
        ' Cloning an array operand keeps the same array instance, so element writes through either
        ' operand reach one array.
        Dim sharing = NumericOps.Create(numbers, GetType(Integer())).Clone()
        Assert.Same(numbers, sharing.GetValue())
    End Sub

    <Fact>
    Public Sub EachClassRefusesWhatItsRulesRefuse()
        Dim e = NumericOps.Create(Shade.Dark, GetType(Shade))
        ' SetValue(Nothing) on an enum and a plain Object offered as PointS both raise
        ' ArgumentException; an Integer offered as Double raises InvalidCastException, so Create
        ' does not widen to floating point.
        Assert.Throws(Of ArgumentException)(Sub() e.SetValue(Nothing))
        Assert.Throws(Of ArgumentException)(Function() NumericOps.Create(New Object(), GetType(PointS)))
        Assert.Throws(Of InvalidCastException)(Function() NumericOps.Create(1, GetType(Double)))
    End Sub

    <Fact>
    Public Sub UnsignedValuesWithTheTopBitSetKeepTheirBits()
        Dim u = NumericOps.Create(3000000000UI, GetType(UInteger))
        ' 3000000000 exceeds Int32.MaxValue; its 32 bits read signed are 3000000000 - 4294967296 =
        ' -1294967296.
        Assert.Equal(CInt(-1294967296), u.ToIntBox().ToInt32())
        ' Adding 1 with the unsigned flag keeps the same bits, so reading the sum as UInt32 gives
        ' 3000000001.
        Assert.Equal(3000000001UI, NumericOps.Add(u, NumericOps.Create(1, GetType(Integer)), False, True).ToUInt32())
        Dim ul = NumericOps.Create(&H8000000000000001UL, GetType(ULong))
        Assert.Equal(Long.MinValue + 1, ul.ToIntBox().ToInt64())
        Assert.Equal(&H8000000000000002UL, NumericOps.Add(ul, NumericOps.Create(1, GetType(Integer)), False, True).ToUInt64())
        Assert.Equal(&H80000000UI, NumericOps.Create(Wide.Top, GetType(Wide)).ToUInt32())
        ' UIntPtr.MaxValue comes back as ULong.MaxValue, and a signed SByte -1 narrows by its bits
        ' to Byte 255.
        Assert.Equal(ULong.MaxValue, NumericOps.Create(UIntPtr.MaxValue, GetType(UIntPtr)).ToUInt64())
        Assert.Equal(CByte(255), NumericOps.Create(CSByte(-1), GetType(SByte)).ToByte())
    End Sub

End Class
