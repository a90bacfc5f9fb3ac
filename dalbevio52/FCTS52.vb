''' <summary>
''' The helpers dalbevio52 calls beside those of 014's CONSTS_FCTS (linked into this project): bit casts between
''' Integer and UInteger for the RF stick's result codes and wait times, and xTimer1 of talteria's xcomm.
''' </summary>
Module FCTS52
    Private ReadOnly TimerComm As New talteria.xcomm

    Public Function CUInt32Int(ByVal v As UInteger) As Integer
        Return BitConverter.ToInt32(BitConverter.GetBytes(v), 0)
    End Function

    Public Function CIntUInt32(ByVal v As Integer) As UInteger
        Return BitConverter.ToUInt32(BitConverter.GetBytes(v), 0)
    End Function

    ''' <summary>
    ''' Mode 1 starts the timer for msec milliseconds, mode 2 asks whether they have passed.
    ''' </summary>
    Public Function xTimer1(ByVal msec As Integer, ByVal mode As Integer) As Boolean
        Return TimerComm.xTimer1(msec, mode)
    End Function
End Module
