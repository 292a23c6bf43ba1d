''' <summary>
''' Checks how a 32-bit integer operand, holding -1 or an Integer-based enum, narrows, reinterprets
''' and converts: the typed accessors keep the low bits without range checks, while ConvertTo checks
''' the range and, when its second argument is True, first reads the 32 bits as unsigned.
''' </summary>
Public Class Int32ValueTests

    <Fact>
    Public Sub NarrowingKeepsTheLowBitsAndAsUnsignedReadsThemUnsigned()
        Dim minusOne = NumericOps.Create(-1, GetType(Integer))
        Assert.Equal(4294967295UI, minusOne.ToUInt32())
        Assert.Equal(CByte(255), minusOne.ToByte())
        Assert.Equal(CSByte(-1), minusOne.ToSByte())
        Assert.Equal(CShort(-32768), NumericOps.Create(&H18000, GetType(Integer)).ToInt16())
        Assert.Equal(ChrW(&HFFFF), minusOne.ToChar())
        Assert.Equal(4294967295.0, minusOne.AsUnsigned().ToDouble())
    End Sub

    <Fact>
    Public Sub ConvertToIsCheckedAndReadsTheBitsUnsignedWhenAsked()
        Dim minusOne = NumericOps.Create(-1, GetType(Integer))
        Assert.Equal(-1L, minusOne.ConvertTo(GetType(Long), False))
        ' Read unsigned, -1 becomes 4294967295, which fits Long and UInteger but not Integer; read
        ' signed, -1 fails the UInteger range check.
        Assert.Equal(4294967295L, minusOne.ConvertTo(GetType(Long), True))
        Assert.Equal(4294967295UI, minusOne.ConvertTo(GetType(UInteger), True))
        Assert.Throws(Of OverflowException)(Function() minusOne.ConvertTo(GetType(Integer), True))
        Assert.Throws(Of OverflowException)(Function() minusOne.ConvertTo(GetType(UInteger), False))
        Assert.Throws(Of OverflowException)(Function() NumericOps.Create(300, GetType(Integer)).ConvertTo(GetType(Byte), False))
        Assert.Throws(Of ArgumentException)(Function() minusOne.ConvertTo(GetType(Single), False))
    End Sub

    <Fact>
    Public Sub AnIntegerEnumConvertsThroughIt()
        Dim dark = NumericOps.Create(Shade.Dark, GetType(Shade))
        Assert.Equal(CByte(255), dark.ToByte())
        Assert.Equal(65535US, dark.ToUInt16())
        Assert.Equal(CShort(-1), dark.ConvertTo(GetType(Short), False))
        ' Shade.Dark is -1 held in 32 bits, so unsigned reading gives 4294967295 and not
        ' ULong.MaxValue.
        Assert.Equal(4294967295UL, dark.ConvertTo(GetType(ULong), True))
    End Sub

End Class
