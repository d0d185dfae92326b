''' <summary>
''' A measure read as a block of registers, such as a waveform phase.
''' </summary>
Public Class ComplexMeasure
    Public Property AnswerReadingLength As Integer
End Class
