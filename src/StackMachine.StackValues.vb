Partial Public Class StackMachine

    ''' <summary>
    ''' Holds an unsigned 64-bit slot. Narrow reads mask and, where signed, sign-extend the low
    ''' bits. Loading it onto the stack gives a LongValue with the same bit pattern. Stores read any
    ''' other StackValue through its AsUInt64.
    ''' </summary>
    Private NotInheritable Class UInt64Accessor
        Inherits StackValue

        Private _storedUInt64 As ULong

        Public Overrides Function AsByte() As Byte
            ' Masking before CByte keeps only the low byte, so the conversion cannot overflow.
            Return CByte(_storedUInt64 And &HFFUL)
        End Function

        Public Overrides Function ToStackType() As StackValue
            ' Reinterprets the bits instead of converting the value, so anything above
            ' Long.MaxValue comes out negative. For example, ULong.MaxValue becomes -1.
            Return New LongValue(BitConverter.ToInt64(BitConverter.GetBytes(_storedUInt64), 0))
        End Function

        Public Overrides Function ToInt16() As Short
            ' Keeps the low 16 bits, then sign-extends them with xor and subtract. For example,
            ' 0xFFFF becomes 0x7FFF - 0x8000 = -1, and 0x8000 becomes -32768.
            Return CShort((CInt(_storedUInt64 And &HFFFFUL) Xor &H8000) - &H8000)
        End Function

        ''' <summary>
        ''' Keeps the low 32 bits unchanged, so 0x0123456789ABCDEF reads as 0x89ABCDEF.
        ''' </summary>
        Public Overrides Function AsUInt32() As UInteger
            Return CUInt(_storedUInt64 And &HFFFFFFFFUL)
        End Function

        ''' <summary>
        ''' Gives the same bits as ToStackType. The base AsUInt64 reinterprets them back, so ULong
        ''' to Long to ULong keeps every value, and ULong.MaxValue returns as itself after passing
        ''' through -1.
        ''' </summary>
        Public Overrides Function AsInt64() As Long
            Return BitConverter.ToInt64(BitConverter.GetBytes(_storedUInt64), 0)
        End Function

        ''' <summary>
        ''' Returns the boxed ULong. FloatValue and DoubleValue convert the number from this, not
        ''' the bits.
        ''' </summary>
        Public Overrides Function GetValue() As Object
            Return _storedUInt64
        End Function

        Public Overrides Function AsInt32() As Integer
            ' Works in Long so the subtraction cannot overflow. For example, 0xFFFFFFFF becomes
            ' 0x7FFFFFFF - 0x80000000 = -1.
            Return CInt((CLng(_storedUInt64 And &HFFFFFFFFUL) Xor &H80000000L) - &H80000000L)
        End Function

        ''' <summary>
        ''' Overrides the base reinterpretation so the stored value is returned directly.
        ''' </summary>
        Public Overrides Function AsUInt64() As ULong
            Return _storedUInt64
        End Function

        ''' <summary>
        ''' Float and Double targets are built here from the number. Every other target goes through
        ''' the base, whose target SetValue reads bits. For example, 0x8000000000000000 becomes
        ''' about 9.22E+18 as Double but Long.MinValue as Long.
        ''' </summary>
        Public Overrides Function CreateAccessor(targetType As Type) As StackValue
            If targetType Is GetType(Single) Then
                ' The float targets take the numeric value rather than the bit pattern, so large
                ' values lose precision.
                Return New FloatValue(_storedUInt64)
            End If
            If targetType Is GetType(Double) Then
                Return New DoubleValue(_storedUInt64)
            End If
            ' LongValue gets the bits through AsInt64, and IntValue gets only the low 32 bits
            ' through AsInt32. Any other type throws NotSupportedException.
            Return MyBase.CreateAccessor(targetType)
        End Function

        ''' <summary>
        ''' Another StackValue is read through its own AsUInt64. Anything else goes through
        ''' Convert.ToUInt64, which throws for negative or too-large numbers.
        ''' </summary>
        Public Overrides Sub SetValue(value As Object)
            Dim other As StackValue = TryCast(value, StackValue)
            If other IsNot Nothing Then
                ' For a LongValue this is the base bit reinterpretation, so -1 becomes
                ' ULong.MaxValue. For FloatValue and DoubleValue it goes through their truncating
                ' AsInt64.
                _storedUInt64 = other.AsUInt64()
                Return
            End If
            _storedUInt64 = Convert.ToUInt64(value)
        End Sub

        Public Overrides Function ToSByte() As SByte
            ' Sign-extends the low byte, so 0xFF becomes 0x7F - 0x80 = -1.
            Return CSByte((CInt(_storedUInt64 And &HFFUL) Xor &H80) - &H80)
        End Function

        ''' <summary>
        ''' Keeps the low 16 bits, so 0x0123456789ABCDEF reads as 0xCDEF.
        ''' </summary>
        Public Overrides Function AsUInt16() As UShort
            Return CUShort(_storedUInt64 And &HFFFFUL)
        End Function
    End Class

    ''' <summary>
    ''' Holds an unsigned 16-bit slot. Wider reads zero-extend, and only ToSByte and ToInt16
    ''' sign-extend. Loading gives an IntValue.
    ''' </summary>
    Private NotInheritable Class UInt16Accessor
        Inherits StackValue

        Private _storedUInt16 As UShort

        ''' <summary>
        ''' Keeps the low byte, so 0xCDEF reads as 0xEF.
        ''' </summary>
        Public Overrides Function AsByte() As Byte
            Return CByte(_storedUInt16 And &HFFUS)
        End Function

        Public Overrides Function AsUInt32() As UInteger
            Return _storedUInt16
        End Function

        Public Overrides Function AsInt64() As Long
            Return _storedUInt16
        End Function

        Public Overrides Function ToSByte() As SByte
            ' The And keeps UShort, and the Xor with an Integer literal widens to Integer so the
            ' subtraction can go negative. For example, 0xEF becomes 0x6F - 0x80 = -17.
            Return CSByte(((_storedUInt16 And &HFFUS) Xor &H80) - &H80)
        End Function

        Public Overrides Function AsUInt64() As ULong
            Return _storedUInt16
        End Function

        ''' <summary>
        ''' Zero-extends, so 0xCDEF reads as 52719 here while ToInt16 gives -12817.
        ''' </summary>
        Public Overrides Function AsInt32() As Integer
            Return _storedUInt16
        End Function

        Public Overrides Function ToInt16() As Short
            ' Sign-extends the stored bits, so 0xFFFF becomes -1.
            Return CShort((_storedUInt16 Xor &H8000) - &H8000)
        End Function

        Public Overrides Function GetValue() As Object
            Return _storedUInt16
        End Function

        Public Overrides Function ToStackType() As StackValue
            ' Zero-extends into IntValue, so 0xFFFF becomes 65535, not -1.
            Return New IntValue(_storedUInt16)
        End Function

        ''' <summary>
        ''' Maps the 16 bits directly to a UTF-16 code unit.
        ''' </summary>
        Public Overrides Function AsChar() As Char
            Return ChrW(_storedUInt16)
        End Function

        ''' <summary>
        ''' A StackValue is truncated to its low 16 bits, so IntValue 0x12345 stores 0x2345. A raw
        ''' number goes through Convert.ToUInt16, which throws OverflowException for values such as
        ''' 70000.
        ''' </summary>
        Public Overrides Sub SetValue(value As Object)
            Dim other As StackValue = TryCast(value, StackValue)
            If other IsNot Nothing Then
                _storedUInt16 = other.AsUInt16()
                Return
            End If
            _storedUInt16 = Convert.ToUInt16(value)
        End Sub

        Public Overrides Function AsUInt16() As UShort
            Return _storedUInt16
        End Function
    End Class

    ''' <summary>
    ''' Base for slot and stack values. Subclasses must supply only GetValue, SetValue, ToStackType
    ''' and AsInt64. Every narrower read is derived from AsInt64 by masking and sign-extending, so a
    ''' subclass that overrides nothing else still answers every width.
    ''' </summary>
    Private MustInherit Class StackValue
        Public MustOverride Function GetValue() As Object

        Public MustOverride Sub SetValue(value As Object)

        ''' <summary>
        ''' Gives the form pushed on the stack. LongValue, IntValue and DoubleValue return
        ''' themselves, FloatValue widens to DoubleValue, UInt64Accessor gives LongValue and
        ''' UInt16Accessor gives IntValue.
        ''' </summary>
        Public MustOverride Function ToStackType() As StackValue

        Public MustOverride Function AsInt64() As Long

        ''' <summary>
        ''' For FloatValue and DoubleValue, AsInt64 has already truncated, so this is the low byte
        ''' of the whole-number part.
        ''' </summary>
        Public Overridable Function AsByte() As Byte
            Return CByte(AsInt64() And &HFFL)
        End Function

        Public Overridable Function ToSByte() As SByte
            Return CSByte(((AsInt64() And &HFFL) Xor &H80) - &H80)
        End Function

        Public Overridable Function ToInt16() As Short
            Return CShort(((AsInt64() And &HFFFFL) Xor &H8000) - &H8000)
        End Function

        Public Overridable Function AsUInt16() As UShort
            Return CUShort(AsInt64() And &HFFFFL)
        End Function

        ''' <summary>
        ''' Masks in Long so the subtraction stays in range. For example, 0x89ABCDEF = 2309737967
        ''' minus 2^32 gives -1985229329.
        ''' </summary>
        Public Overridable Function AsInt32() As Integer
            Return CInt(((AsInt64() And &HFFFFFFFFL) Xor &H80000000L) - &H80000000L)
        End Function

        Public Overridable Function AsUInt32() As UInteger
            Return CUInt(AsInt64() And &HFFFFFFFFL)
        End Function

        ''' <summary>
        ''' Reinterprets the signed bits rather than converting, so -1 becomes ULong.MaxValue
        ''' instead of throwing.
        ''' </summary>
        Public Overridable Function AsUInt64() As ULong
            Return BitConverter.ToUInt64(BitConverter.GetBytes(AsInt64()), 0)
        End Function

        ''' <summary>
        ''' Reads through AsUInt16, so only the low 16 bits pick the character.
        ''' </summary>
        Public Overridable Function AsChar() As Char
            Return ChrW(AsUInt16())
        End Function

        ''' <summary>
        ''' Makes a value of the target type and sets it from this one through its own SetValue.
        ''' </summary>
        Public Overridable Function CreateAccessor(targetType As Type) As StackValue
            Dim result As StackValue
            If targetType Is GetType(ULong) Then
                result = New UInt64Accessor()
            ElseIf targetType Is GetType(UShort) Then
                result = New UInt16Accessor()
            ElseIf targetType Is GetType(Long) Then
                result = New LongValue(0)
            ElseIf targetType Is GetType(Integer) Then
                result = New IntValue(0)
            ElseIf targetType Is GetType(Single) Then
                result = New FloatValue(0)
            ElseIf targetType Is GetType(Double) Then
                result = New DoubleValue(0)
            Else
                ' Throws before any value is made for types outside this chain.
                Throw New NotSupportedException()
            End If
            ' The new value reads this one in its own way. UInt64Accessor uses AsUInt64,
            ' UInt16Accessor uses AsUInt16, LongValue uses AsInt64 and IntValue uses AsInt32.
            ' FloatValue and DoubleValue convert the number from GetValue.
            result.SetValue(Me)
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Signed 64-bit stack value. All base reads derive from its stored value.
    ''' </summary>
    Private NotInheritable Class LongValue
        Inherits StackValue

        Private _storedInt64 As Long

        Public Sub New(value As Long)
            _storedInt64 = value
        End Sub

        Public Overrides Function GetValue() As Object
            Return _storedInt64
        End Function

        ''' <summary>
        ''' A StackValue is read through AsInt64, which keeps the bits of a UInt64Accessor and
        ''' truncates floats. Raw values go through Convert.ToInt64.
        ''' </summary>
        Public Overrides Sub SetValue(value As Object)
            Dim other As StackValue = TryCast(value, StackValue)
            If other IsNot Nothing Then
                _storedInt64 = other.AsInt64()
                Return
            End If
            _storedInt64 = Convert.ToInt64(value)
        End Sub

        ''' <summary>
        ''' Returns the same instance, so a later SetValue on the loaded value also changes this
        ''' one.
        ''' </summary>
        Public Overrides Function ToStackType() As StackValue
            Return Me
        End Function

        Public Overrides Function AsInt64() As Long
            Return _storedInt64
        End Function
    End Class

    ''' <summary>
    ''' Signed 32-bit stack value.
    ''' </summary>
    Private NotInheritable Class IntValue
        Inherits StackValue

        Private _storedInt32 As Integer

        Public Sub New(value As Integer)
            _storedInt32 = value
        End Sub

        Public Overrides Function GetValue() As Object
            Return _storedInt32
        End Function

        ''' <summary>
        ''' Another StackValue is read through AsInt32, so only its low 32 bits, sign-extended, are
        ''' kept. For example, 0x8000000000000000 stores 0.
        ''' </summary>
        Public Overrides Sub SetValue(value As Object)
            Dim other As StackValue = TryCast(value, StackValue)
            If other IsNot Nothing Then
                _storedInt32 = other.AsInt32()
                Return
            End If
            _storedInt32 = Convert.ToInt32(value)
        End Sub

        Public Overrides Function ToStackType() As StackValue
            Return Me
        End Function

        ''' <summary>
        ''' Sign-extends, so -1 stays -1 in every wider read.
        ''' </summary>
        Public Overrides Function AsInt64() As Long
            Return _storedInt32
        End Function
    End Class

    ''' <summary>
    ''' Single-precision value that is widened to DoubleValue when loaded.
    ''' </summary>
    Private NotInheritable Class FloatValue
        Inherits StackValue

        Private _storedSingle As Single

        Public Sub New(value As Single)
            _storedSingle = value
        End Sub

        Public Overrides Function GetValue() As Object
            Return _storedSingle
        End Function

        ''' <summary>
        ''' Converts the other value's number from GetValue, not its bits. UInt64 0x8000000000000000
        ''' becomes 9.223372E+18.
        ''' </summary>
        Public Overrides Sub SetValue(value As Object)
            Dim other As StackValue = TryCast(value, StackValue)
            If other IsNot Nothing Then
                _storedSingle = Convert.ToSingle(other.GetValue())
                Return
            End If
            _storedSingle = Convert.ToSingle(value)
        End Sub

        Public Overrides Function ToStackType() As StackValue
            Return New DoubleValue(_storedSingle)
        End Function

        ''' <summary>
        ''' Truncates toward zero, so -2.7 reads as -2, and every narrower base read starts from
        ''' that whole number.
        ''' </summary>
        Public Overrides Function AsInt64() As Long
            Return CLng(Math.Truncate(_storedSingle))
        End Function
    End Class

    Private NotInheritable Class DoubleValue
        Inherits StackValue

        Private _storedDouble As Double

        Public Sub New(value As Double)
            _storedDouble = value
        End Sub

        Public Overrides Function GetValue() As Object
            Return _storedDouble
        End Function

        ''' <summary>
        ''' Like FloatValue, converts the other value's number from GetValue rather than its bits.
        ''' </summary>
        Public Overrides Sub SetValue(value As Object)
            Dim other As StackValue = TryCast(value, StackValue)
            If other IsNot Nothing Then
                _storedDouble = Convert.ToDouble(other.GetValue())
                Return
            End If
            _storedDouble = Convert.ToDouble(value)
        End Sub

        Public Overrides Function ToStackType() As StackValue
            Return Me
        End Function

        ''' <summary>
        ''' Truncates toward zero before the base masks any narrower read.
        ''' </summary>
        Public Overrides Function AsInt64() As Long
            Return CLng(Math.Truncate(_storedDouble))
        End Function
    End Class

End Class
