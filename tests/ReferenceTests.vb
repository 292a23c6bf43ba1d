''' <summary>
''' Tests the NumericOps operands that refer to storage held elsewhere: fields reached through an
''' object, an array element or a native pointer, plus array elements, forwarding and barrier
''' wrappers, pairs and method pointers. Most tests write through an operand with SetValue and then
''' inspect the underlying storage, or read through it and check the value. Holder supplies a class
''' with a writable public Integer field for FieldOf.
''' </summary>
Public Class Holder
    Public Count As Integer
End Class

Public Class ReferenceTests

    <Fact>
    Public Sub FieldOfReadsAndWritesAClassInstanceField()
        Dim instance As New Holder With {.Count = 4}
        Dim count As NumericOps.IOperand = NumericOps.FieldOf(NumericOps.Create(instance, GetType(Holder)), GetType(Holder).GetField("Count"))
        Assert.Equal(4, count.ToInt32())
        count.SetValue(11)
        Assert.Equal(11, instance.Count)
        Assert.Equal(GetType(Integer), count.GetValueType())
    End Sub

    <Fact>
    Public Sub FieldOfAnArrayElementStructIsWrittenBackIntoTheArray()
        Dim points(1) As PointS
        ' Writing a field of a struct element must land in the array itself at element 1 and leave
        ' element 0 untouched.
        NumericOps.FieldOf(NumericOps.ElementOf(points, 1), GetType(PointS).GetField("Y")).SetValue(7)
        Assert.Equal(7, points(1).Y)
        Assert.Equal(0, points(0).Y)
    End Sub

    <Fact>
    Public Sub FieldOfAPointerReadsTheStructInNativeMemory()
        Dim memory As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(PointS)))
        Try
            ' AllocHGlobal memory is uninitialized, so StructureToPtr is told not to free any
            ' previous contents; the Finally block releases the memory even when an assertion
            ' fails.
            Marshal.StructureToPtr(New PointS With {.X = 5, .Y = 6}, memory, False)
            Dim pointerType As Type = GetType(PointS).MakePointerType()
            Dim boxed As Object = GetType(Reflection.Pointer).GetMethod("Box").Invoke(Nothing, New Object() {memory, pointerType})
            Dim y As NumericOps.IOperand = NumericOps.FieldOf(NumericOps.Create(boxed, pointerType), GetType(PointS).GetField("Y"))
            Assert.Equal(6, y.ToInt32())
        Finally
            Marshal.FreeHGlobal(memory)
        End Try
    End Sub

    <Fact>
    Public Sub ElementOfNarrowsToTheElementTypeOrRaises()
        Dim bytes(2) As Byte
        Dim element As NumericOps.IOperand = NumericOps.ElementOf(bytes, 2)
        element.SetValue(200)
        Assert.Equal(CByte(200), bytes(2))
        Assert.Equal(200, element.ToInt32())
        ' A value outside Byte range raises OverflowException and leaves the stored 200 in place.
        Assert.Throws(Of OverflowException)(Sub() element.SetValue(300))
        Assert.Equal(CByte(200), bytes(2))
    End Sub

    <Fact>
    Public Sub ForwardToWritesReachTheTargetThroughClonesToo()
        Dim target As NumericOps.IOperand = NumericOps.Create(1, GetType(Integer))
        Dim forward As NumericOps.IOperand = NumericOps.ForwardTo(target)
        forward.SetValue(2)
        Assert.Equal(2, target.ToInt32())
        ' A clone of a forwarding operand still writes to the same target.
        forward.Clone().SetValue(3)
        Assert.Equal(3, target.ToInt32())
        Assert.Equal(3L, forward.ToInt64())
    End Sub

    <Fact>
    Public Sub WithBarrierPassesThroughButIsNeverCopied()
        Dim target As NumericOps.IOperand = NumericOps.Create(-1L, GetType(Long))
        Dim guarded As NumericOps.IOperand = NumericOps.WithBarrier(target)
        ' Reads narrow the target's Long bits: -1 gives Byte 255 and &H18000 gives Short -32768,
        ' while the type code stays Int64; ToIntBox returns the barrier itself and Clone is
        ' refused.
        Assert.Equal(CByte(255), guarded.ToByte())
        guarded.SetValue(&H18000L)
        Assert.Equal(&H18000L, target.ToInt64())
        Assert.Equal(CShort(-32768), guarded.ToInt16())
        Assert.Equal(TypeCode.Int64, guarded.GetTypeCode())
        Assert.Same(guarded, guarded.ToIntBox())
        Assert.Throws(Of InvalidOperationException)(Function() guarded.Clone())
    End Sub

    <Fact>
    Public Sub PairWritesTheNarrowedValueIntoBoth()
        Dim bytes(1) As Byte
        Dim local As NumericOps.IOperand = NumericOps.Create(Nothing, GetType(Object))
        Dim pair As NumericOps.IOperand = NumericOps.Pair(local, NumericOps.ElementOf(bytes, 1))
        ' Both the Byte element and the Object-typed local end up holding Byte 200, not Long 200.
        pair.SetValue(200L)
        Assert.Equal(CByte(200), bytes(1))
        Assert.Equal(Of Object)(CByte(200), local.GetValue())
        Assert.Equal(Of Object)(CByte(200), pair.GetValue())
    End Sub

    <Fact>
    Public Sub MethodPointerIsTheMethodsFunctionPointer()
        Dim method As Reflection.MethodInfo = GetType(Math).GetMethod("Abs", New Type() {GetType(Integer)})
        ' GetNativePointer on a method operand must equal the address from the method's
        ' MethodHandle.GetFunctionPointer.
        Assert.Equal(method.MethodHandle.GetFunctionPointer(), NumericOps.Create(method, GetType(Reflection.MethodBase)).GetNativePointer())
    End Sub

End Class
