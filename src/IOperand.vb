Partial Public Class NumericOps

    ''' <summary>
    ''' A value or a reference to a value. Each member is declared once here; a class overrides
    ''' the ones it holds and gets the stored value through System.Convert for the rest.
    ''' </summary>
    Public MustInherit Class IOperand

        Public Overridable Function GetValue() As Object
            Throw New NotSupportedException
        End Function

        Public Overridable Sub SetValue(ByVal value As Object)
            Throw New NotSupportedException
        End Sub

        Public Overridable Function Clone() As IOperand
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' The value in its stack form: an Int32Value, Int64Value, SingleBox or DoubleBox.
        ''' </summary>
        Public MustOverride Function ToIntBox() As IConvertibleValue

        Public Overridable Function ToInt32() As Integer
            Return Convert.ToInt32(GetValue())
        End Function

        Public Overridable Function ToInt64() As Long
            Return Convert.ToInt64(GetValue())
        End Function

        Public Overridable Function ToUInt32() As UInteger
            Return Convert.ToUInt32(GetValue())
        End Function

        Public Overridable Function ToUInt64() As ULong
            Return Convert.ToUInt64(GetValue())
        End Function

        Public Overridable Function ToInt16() As Short
            Return Convert.ToInt16(GetValue())
        End Function

        Public Overridable Function ToUInt16() As UShort
            Return Convert.ToUInt16(GetValue())
        End Function

        Public Overridable Function ToByte() As Byte
            Return Convert.ToByte(GetValue())
        End Function

        Public Overridable Function ToSByte() As SByte
            Return Convert.ToSByte(GetValue())
        End Function

        Public Overridable Function ToSingle() As Single
            Return Convert.ToSingle(GetValue())
        End Function

        Public Overridable Function ToDouble() As Double
            Return Convert.ToDouble(GetValue())
        End Function

        Public Overridable Function ToChar() As Char
            Return Convert.ToChar(GetValue())
        End Function

        ''' <summary>
        ''' The truth value: nonzero for a number, non-Nothing for a reference.
        ''' </summary>
        Public Overridable Function HasValue() As Boolean
            Return Convert.ToBoolean(GetValue())
        End Function

        Public Overridable Function ToNativeInt() As IntPtr
            Return New IntPtr(ToInt64())
        End Function

        Public Overridable Function ToNativeUInt() As UIntPtr
            Return New UIntPtr(ToUInt64())
        End Function

        ''' <summary>
        ''' The address the value points at.
        ''' </summary>
        Public Overridable Function GetNativePointer() As IntPtr
            Return ToNativeInt()
        End Function

        Public Overridable Function GetTypeCode() As TypeCode
            Return ToIntBox().GetTypeCode()
        End Function

        Public Overridable Function GetValueType() As Type
            Return GetValue().GetType()
        End Function

        Public Overridable Function ConvertTo(ByVal targetType As Type, ByVal sourceIsUnsigned As Boolean) As Object
            Return Convert.ChangeType(GetValue(), targetType)
        End Function

        ''' <summary>
        ''' The value read unsigned, through its stack form.
        ''' </summary>
        Public Overridable Function AsUnsigned() As IOperand
            Dim stackForm As IConvertibleValue = ToIntBox()
            If stackForm Is Me Then
                Return Me
            End If
            Return stackForm.AsUnsigned()
        End Function

        Public Overridable Function IsValid() As Boolean
            Return False
        End Function

        Public Overridable Sub SetField(ByVal field As Reflection.FieldInfo, ByVal value As Object)
            ' A boxed struct passed as Object would be copied, so it is passed as ValueType.
            Dim box As ValueType = TryCast(GetValue(), ValueType)
            If box Is Nothing Then
                field.SetValue(GetValue(), value)
            Else
                field.SetValue(box, value)
            End If
        End Sub

    End Class

    Public MustInherit Class IConvertibleValue
        Inherits IOperand

        Public Overrides Function ToIntBox() As IConvertibleValue
            Return Me
        End Function

        Public Overrides Function GetTypeCode() As TypeCode
            Return TypeCode.Object
        End Function

    End Class

End Class
