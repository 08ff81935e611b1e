Partial Public Class StackMachine

    Partial Private NotInheritable Class ByteBuffer
        ''' <summary>
        ''' Starts at zero, since it has no initializer.
        ''' </summary>
        Private _position As Integer
        ''' <summary>
        ''' Stays Nothing until assigned, since it has no initializer.
        ''' </summary>
        Private _buffer As Byte()
    End Class

End Class
