Partial Public Class NumericOps

    ''' <summary>
    ''' Wraps value in the class that holds valueType. The value goes in through that class's own
    ''' SetValue, so its rules hold: DoubleBox takes only a boxed Double, EnumNode refuses Nothing
    ''' and ObjectFieldCopier refuses a reference type.
    ''' </summary>
    Public Shared Function Create(ByVal value As Object, ByVal valueType As Type) As IOperand
        Dim operand As IOperand
        ' The order of these tests matters. An enum reports its underlying integer code, and
        ' IntPtr, UIntPtr and arrays report TypeCode.Object, so without these earlier checks they
        ' would reach the type-code switch as plain integer boxes or object holders.
        If valueType.IsPointer Then
            ' PointerBox takes value and valueType through its constructor and returns here, so
            ' the shared SetValue step below never runs for it.
            Return New PointerBox(value, valueType)
        ElseIf valueType.IsEnum Then
            ' EnumNode's constructor runs its own SetValue, so Nothing throws ArgumentException
            ' there and a non-enum value fails in the cast.
            Return New EnumNode(value)
        ElseIf valueType = GetType(IntPtr) Then
            ' The zero pointer is only a placeholder. SetValue below replaces it and rebuilds the
            ' mirrored number node, so value must be a boxed IntPtr.
            operand = New IntPtrNode(IntPtr.Zero)
        ElseIf valueType = GetType(UIntPtr) Then
            operand = New UIntPtrNode(UIntPtr.Zero)
        ElseIf valueType.IsArray Then
            operand = New ArrayHolder(Nothing)
        ElseIf GetType(Reflection.MethodBase).IsAssignableFrom(valueType) Then
            operand = New MethodBaseNode(Nothing)
        Else
            Select Case Type.GetTypeCode(valueType)
                Case TypeCode.Boolean
                    operand = New BoolBox(False)
                Case TypeCode.Char
                    operand = New CharBox(ChrW(0))
                Case TypeCode.SByte
                    operand = New SByteBox(0)
                Case TypeCode.Byte
                    operand = New ByteBox(0)
                Case TypeCode.Int16
                    operand = New Int16Box(0)
                Case TypeCode.UInt16
                    operand = New UInt16Box(0)
                Case TypeCode.Int32
                    operand = New Int32Value(0)
                Case TypeCode.UInt32
                    operand = New UInt32Box(0)
                Case TypeCode.Int64
                    operand = New Int64Value(0)
                Case TypeCode.UInt64
                    operand = New UInt64Box(0)
                Case TypeCode.Single
                    operand = New SingleBox(0)
                Case TypeCode.Double
                    operand = New DoubleBox(0)
                Case TypeCode.String
                    operand = New StringBox(Nothing)
                ' Decimal and DateTime have their own type codes but no case here. They land in
                ' Case Else and, being value types, get ObjectFieldCopier.
                Case Else
                    If valueType.IsValueType Then
                        operand = New ObjectFieldCopier(Nothing)
                    Else
                        operand = New ObjectBox(Nothing)
                    End If
            End Select
        End If
        ' The zero or Nothing placeholders chosen above are overwritten here. For example,
        ' Create(5, GetType(Int32)) builds Int32Value(0) and then passes the boxed 5 to its
        ' SetValue.
        operand.SetValue(value)
        Return operand
    End Function

    ''' <summary>
    ''' The wider of the two operands' stack kinds (Int32, Int64, Single, Double, in that order),
    ''' or Object when either operand is of another kind.
    ''' </summary>
    Private Shared Function WiderTypeCode(ByVal left As IOperand, ByVal right As IOperand) As TypeCode
        ' The array index is the rank. Int32 with Single gives ranks 0 and 2, so Single is
        ' returned. Int64 with a String operand gives -1 for the string, so the result is Object.
        Dim order As TypeCode() = {TypeCode.Int32, TypeCode.Int64, TypeCode.Single, TypeCode.Double}
        Dim leftRank As Integer = Array.IndexOf(order, left.GetTypeCode())
        Dim rightRank As Integer = Array.IndexOf(order, right.GetTypeCode())
        If leftRank < 0 OrElse rightRank < 0 Then
            Return TypeCode.Object
        End If
        Return order(Math.Max(leftRank, rightRank))
    End Function

    Public Shared Function Add(ByVal left As IOperand, ByVal right As IOperand, ByVal checkOverflow As Boolean, ByVal isUnsigned As Boolean) As IOperand
        ' This test runs before WiderTypeCode so that pointer arithmetic goes to PointerBox
        ' whatever type code the other operand reports.
        If TypeOf left Is PointerBox OrElse TypeOf right Is PointerBox Then
            Return PointerBox.AddValues(left, right, checkOverflow, isUnsigned)
        End If
        Select Case WiderTypeCode(left, right)
            Case TypeCode.Int32
                Return Int32Value.Add(left, right, checkOverflow, isUnsigned)
            Case TypeCode.Int64
                Return Int64Value.Sum(left, right, checkOverflow, isUnsigned)
            Case TypeCode.Single
                Return SingleBox.AddSingle(left, right, checkOverflow, isUnsigned)
            Case TypeCode.Double
                Return DoubleBox.AddDouble(left, right, checkOverflow, isUnsigned)
        End Select
        ' Reached when WiderTypeCode returns Object, for example when one operand is a string or a
        ' struct.
        Throw New InvalidOperationException
    End Function

    Public Shared Function Subtract(ByVal left As IOperand, ByVal right As IOperand, ByVal checkOverflow As Boolean, ByVal isUnsigned As Boolean) As IOperand
        If TypeOf left Is PointerBox OrElse TypeOf right Is PointerBox Then
            Return PointerBox.SubtractValues(left, right, checkOverflow, isUnsigned)
        End If
        Select Case WiderTypeCode(left, right)
            Case TypeCode.Int32
                Return Int32Value.Subtract(left, right, checkOverflow, isUnsigned)
            Case TypeCode.Int64
                Return Int64Value.Subtract(left, right, checkOverflow, isUnsigned)
            Case TypeCode.Single
                Return SingleBox.SubtractSingle(left, right, checkOverflow, isUnsigned)
            Case TypeCode.Double
                Return DoubleBox.SubtractDouble(left, right, checkOverflow, isUnsigned)
        End Select
        Throw New InvalidOperationException
    End Function

    ''' <summary>
    ''' Unlike Add and Subtract, there is no PointerBox branch here, so both operands are routed
    ''' only by their type codes.
    ''' </summary>
    Public Shared Function Multiply(ByVal left As IOperand, ByVal right As IOperand, ByVal checkOverflow As Boolean, ByVal isUnsigned As Boolean) As IOperand
        Select Case WiderTypeCode(left, right)
            Case TypeCode.Int32
                Return Int32Value.Multiply(left, right, checkOverflow, isUnsigned)
            Case TypeCode.Int64
                Return Int64Value.MultiplyLong(left, right, checkOverflow, isUnsigned)
            Case TypeCode.Single
                Return SingleBox.MultiplySingle(left, right, checkOverflow, isUnsigned)
            Case TypeCode.Double
                Return DoubleBox.MultiplyDouble(left, right, checkOverflow, isUnsigned)
        End Select
        Throw New InvalidOperationException
    End Function

    ''' <summary>
    ''' No overflow flag is taken. isUnsigned is passed on to whichever implementation is chosen.
    ''' </summary>
    Public Shared Function Divide(ByVal left As IOperand, ByVal right As IOperand, ByVal isUnsigned As Boolean) As IOperand
        Select Case WiderTypeCode(left, right)
            Case TypeCode.Int32
                Return Int32Value.Divide(left, right, isUnsigned)
            Case TypeCode.Int64
                Return Int64Value.Divide(left, right, isUnsigned)
            Case TypeCode.Single
                Return SingleBox.DivideSingle(left, right, isUnsigned)
            Case TypeCode.Double
                Return DoubleBox.DivideDouble(left, right, isUnsigned)
        End Select
        Throw New InvalidOperationException
    End Function

    ''' <summary>
    ''' Only the integer kinds are handled, so a pair that widens to Single or Double reaches the
    ''' throw below.
    ''' </summary>
    Public Shared Function Remainder(ByVal left As IOperand, ByVal right As IOperand, ByVal isUnsigned As Boolean) As IOperand
        Select Case WiderTypeCode(left, right)
            Case TypeCode.Int32
                Return Int32Value.Remainder(left, right, isUnsigned)
            Case TypeCode.Int64
                Return Int64Value.Remainder(left, right, isUnsigned)
        End Select
        Throw New InvalidOperationException
    End Function

    ''' <summary>
    ''' Dispatch uses this operand's own code with no widening. Any kind other than the four listed
    ''' throws.
    ''' </summary>
    Public Shared Function Negate(ByVal operand As IOperand) As IOperand
        Select Case operand.GetTypeCode()
            Case TypeCode.Int32
                Return Int32Value.Negate(operand)
            Case TypeCode.Int64
                Return Int64Value.Negate(operand)
            Case TypeCode.Single
                Return SingleBox.NegateSingle(operand)
            Case TypeCode.Double
                Return DoubleBox.NegateDouble(operand)
        End Select
        Throw New InvalidOperationException
    End Function

    ''' <summary>
    ''' Bitwise operations accept only an Int32 or Int64 result from WiderTypeCode. A pair that
    ''' widens to Single or Double throws.
    ''' </summary>
    Public Shared Function [And](ByVal left As IOperand, ByVal right As IOperand) As IOperand
        Select Case WiderTypeCode(left, right)
            Case TypeCode.Int32
                Return Int32Value.And(left, right)
            Case TypeCode.Int64
                Return Int64Value.BitwiseAnd(left, right)
        End Select
        Throw New InvalidOperationException
    End Function

    Public Shared Function [Or](ByVal left As IOperand, ByVal right As IOperand) As IOperand
        Select Case WiderTypeCode(left, right)
            Case TypeCode.Int32
                Return Int32Value.Or(left, right)
            Case TypeCode.Int64
                Return Int64Value.BitwiseOr(left, right)
        End Select
        Throw New InvalidOperationException
    End Function

    Public Shared Function [Xor](ByVal left As IOperand, ByVal right As IOperand) As IOperand
        Select Case WiderTypeCode(left, right)
            Case TypeCode.Int32
                Return Int32Value.Xor(left, right)
            Case TypeCode.Int64
                Return Int64Value.Xor(left, right)
        End Select
        Throw New InvalidOperationException
    End Function

    ''' <summary>
    ''' As in Negate, only the operand's own kind is checked, and only the two integer kinds are
    ''' handled.
    ''' </summary>
    Public Shared Function [Not](ByVal operand As IOperand) As IOperand
        Select Case operand.GetTypeCode()
            Case TypeCode.Int32
                Return Int32Value.Not(operand)
            Case TypeCode.Int64
                Return Int64Value.BitwiseNot(operand)
        End Select
        Throw New InvalidOperationException
    End Function

    Public Shared Function ShiftLeft(ByVal left As IOperand, ByVal right As IOperand) As IOperand
        ' Only the left operand's kind selects the implementation. An Int64 value shifted by an
        ' Int32 count goes to Int64Value.ShiftLeft, and the count's kind is never checked here.
        Select Case left.GetTypeCode()
            Case TypeCode.Int32
                Return Int32Value.ShiftLeft(left, right)
            Case TypeCode.Int64
                Return Int64Value.ShiftLeft(left, right)
        End Select
        Throw New InvalidOperationException
    End Function

    Public Shared Function ShiftRight(ByVal left As IOperand, ByVal right As IOperand, ByVal isUnsigned As Boolean) As IOperand
        ' The same rule as ShiftLeft applies: the left operand alone picks the implementation, and
        ' isUnsigned is forwarded unchanged.
        Select Case left.GetTypeCode()
            Case TypeCode.Int32
                Return Int32Value.ShiftRight(left, right, isUnsigned)
            Case TypeCode.Int64
                Return Int64Value.ShiftRight(left, right, isUnsigned)
        End Select
        Throw New InvalidOperationException
    End Function

    ''' <summary>
    ''' Returns an Int32Value code: 1 equal, 32 less (or unordered), 16 greater. Objects compare
    ''' by reference identity.
    ''' </summary>
    Public Shared Function Compare(ByVal left As IOperand, ByVal right As IOperand, ByVal isUnsigned As Boolean) As IOperand
        ' The pointer test runs before the Object test, so a pointer compared with an object goes
        ' to PointerBox.
        If TypeOf left Is PointerBox OrElse TypeOf right Is PointerBox Then
            Return PointerBox.CompareValues(left, right, isUnsigned)
        End If
        ' This check comes before WiderTypeCode, so an object operand never reaches the numeric
        ' switch.
        If left.GetTypeCode() = TypeCode.Object OrElse right.GetTypeCode() = TypeCode.Object Then
            Return ObjectBox.CompareValues(left, right)
        End If
        Select Case WiderTypeCode(left, right)
            Case TypeCode.Int32
                Return Int32Value.Compare(left, right, isUnsigned)
            Case TypeCode.Int64
                Return Int64Value.Compare(left, right, isUnsigned)
            Case TypeCode.Single
                Return SingleBox.CompareSingle(left, right, isUnsigned)
            Case TypeCode.Double
                Return DoubleBox.CompareDouble(left, right, isUnsigned)
        End Select
        ' Reached when neither side is Object but one is outside the four numeric kinds, such as a
        ' String or Boolean operand.
        Throw New InvalidOperationException
    End Function

    ''' <summary>
    ''' A reference to a field of the value container holds. Writes go through the container's
    ''' SetField, so a container holding a struct keeps the change.
    ''' </summary>
    Public Shared Function FieldOf(ByVal container As IOperand, ByVal field As Reflection.FieldInfo) As IOperand
        ' FieldAccessNode takes the field first and the container second, the reverse of this
        ' method's parameters.
        Return New FieldAccessNode(field, container)
    End Function

    Public Shared Function ElementOf(ByVal array As Array, ByVal index As Integer) As IOperand
        ' The node keeps the array and the index, not the element, so each read and write goes to
        ' the array's current contents. Integral and Char writes are converted to the element type
        ' first.
        Return New ArrayElementNode(array, index)
    End Function

    Public Shared Function ForwardTo(ByVal target As IOperand) As IOperand
        ' The forwarding node and its clones share target, so a write through any of them reaches
        ' the same node.
        Return New ForwardingNode(target)
    End Function

    Public Shared Function WithBarrier(ByVal node As IOperand) As IOperand
        ' The returned node throws on Clone, so callers must keep this instance rather than
        ' copying it.
        Return New MemoryBarrierNode(node)
    End Function

    ''' <summary>
    ''' Reads come from second; a write goes to second first, then first takes what second holds.
    ''' </summary>
    Public Shared Function Pair(ByVal first As IOperand, ByVal second As IOperand) As IOperand
        ' PairNode's constructor takes second before first. That is why the arguments are swapped
        ' here, and it is what makes second the side that reads come from.
        Return New PairNode(second, first)
    End Function

End Class
