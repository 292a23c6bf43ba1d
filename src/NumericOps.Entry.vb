Partial Public Class NumericOps

    ''' <summary>
    ''' Wraps value in the class that holds valueType. The value goes in through that class's own
    ''' SetValue, so its rules hold: DoubleBox takes only a boxed Double, EnumNode refuses Nothing
    ''' and ObjectFieldCopier refuses a reference type.
    ''' </summary>
    Public Shared Function Create(ByVal value As Object, ByVal valueType As Type) As IOperand
        Dim operand As IOperand
        If valueType.IsPointer Then
            Return New PointerBox(value, valueType)
        ElseIf valueType.IsEnum Then
            Return New EnumNode(value)
        ElseIf valueType = GetType(IntPtr) Then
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
                Case Else
                    If valueType.IsValueType Then
                        operand = New ObjectFieldCopier(Nothing)
                    Else
                        operand = New ObjectBox(Nothing)
                    End If
            End Select
        End If
        operand.SetValue(value)
        Return operand
    End Function

End Class
