''' <summary>
''' Prints NumericOps results for Int32 addition with and without overflow checks, a signed versus
''' unsigned comparison, a Double division by zero and a widening conversion.
''' </summary>
Module Program

    Sub Main()
        Dim max As NumericOps.IOperand = NumericOps.Create(Integer.MaxValue, GetType(Integer))
        Dim one As NumericOps.IOperand = NumericOps.Create(1, GetType(Integer))
        Dim minusOne As NumericOps.IOperand = NumericOps.Create(-1, GetType(Integer))

        Console.WriteLine("Int32 MaxValue + 1, wrapping: " & NumericOps.Add(max, one, False, False).GetValue())
        Try
            ' Only OverflowException is caught here, so any other exception from the checked add
            ' ends Main.
            NumericOps.Add(max, one, True, False)
        Catch ex As OverflowException
            Console.WriteLine("Int32 MaxValue + 1, checked: OverflowException")
        End Try
        Console.WriteLine("Compare -1 with 1, signed: " & NumericOps.Compare(minusOne, one, False).GetValue() & ", unsigned: " & NumericOps.Compare(minusOne, one, True).GetValue())
        Dim quotient As NumericOps.IOperand = NumericOps.Divide(NumericOps.Create(1.0, GetType(Double)), NumericOps.Create(0.0, GetType(Double)), False)
        ' InvariantCulture keeps the printed number, including any infinity symbol, independent of
        ' the current culture.
        Console.WriteLine("1.0 / 0.0: " & quotient.ToDouble().ToString(Globalization.CultureInfo.InvariantCulture))
        Console.WriteLine("-1 as UInt32 widened to Int64: " & minusOne.ConvertTo(GetType(Long), True))
    End Sub

End Module
