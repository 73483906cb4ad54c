Namespace Services

    ''' <summary>
    ''' One immutable upload progress report. Callers read the stage as Stage or Message and the
    ''' completed share as Percent or Percentage.
    ''' </summary>
    Public Class StudioUploadProgress

        Public Sub New(stage As String, bytesDone As Long, totalBytes As Long)
            Me.Stage = If(stage, String.Empty)
            Me.BytesDone = bytesDone
            Me.TotalBytes = totalBytes
        End Sub

        Public ReadOnly Property Stage As String
        Public ReadOnly Property BytesDone As Long
        Public ReadOnly Property TotalBytes As Long

        ''' <summary>
        ''' 0 to 100.
        ''' </summary>
        Public ReadOnly Property Percent As Integer
            Get
                If TotalBytes <= 0 Then Return 0
                Return CInt(Math.Max(0, Math.Min(100, BytesDone * 100 \ TotalBytes)))
            End Get
        End Property

        Public ReadOnly Property Message As String
            Get
                Return Stage
            End Get
        End Property

        Public ReadOnly Property Percentage As Integer
            Get
                Return Percent
            End Get
        End Property

    End Class

End Namespace
