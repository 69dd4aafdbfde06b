Namespace CW1
''' <summary>
'''     Single-producer / single-consumer ring of 16-bit mono samples.
'''     Capacity is rounded to the next power of two so wrap uses a mask.
'''     The producer writes blocks of PCM samples; the consumer reads
'''     arbitrary chunks.
'''     On underrun, the reader returns the samples that are available and
'''     the caller pads the rest with silence. The oldest audio can be
'''     skipped by advancing the read index via DropOldest().
'''     Indices are Int64 and only ever increase so we never have to deal
'''     with wrap-around of the cursor itself.
''' </summary>
Friend Class ClassMonoSampleRing
    Private ReadOnly _buffer() As Short
    Private ReadOnly _mask As Integer
    Private _writeIndex As Long
    Private _readIndex As Long

    ''' <param name="requestedCapacity">
    '''     Minimum number of samples the ring must hold. The actual
    '''     allocation is rounded up to the next power of two.
    ''' </param>
    Public Sub New(requestedCapacity As Integer)
        ' Round requestedCapacity up to the next power of two so the
        ' indexing mask is exact and branch-free.
        Dim p = 1
        ' Requests below 2 still get 2 slots, and 100 becomes 128, so the mask is always all
        ' one-bits.
        While p < Math.Max(2, requestedCapacity)
            p <<= 1
        End While
        ReDim _buffer(p - 1)
        _mask = p - 1
    End Sub

    Public ReadOnly Property Capacity As Integer
        Get
            Return _buffer.Length
        End Get
    End Property

    Public ReadOnly Property Available As Integer
        Get
            Dim w = Threading.Interlocked.Read(_writeIndex)
            Dim r = Threading.Interlocked.Read(_readIndex)
            ' Clamped to Capacity because a writer running ahead overwrites unread slots. For
            ' example, w=10 and r=2 give 8.
            Return CInt(Math.Max(0L, Math.Min(_buffer.Length, w - r)))
        End Get
    End Property

    ''' <summary>
    '''     Write samples into the ring. Wrap is handled with the mask.
    '''     Caller is responsible for not writing more than the free space;
    '''     excess samples overwrite the oldest unread ones.
    ''' </summary>
    Public Sub Write(samples() As Short, offset As Integer, count As Integer)
        If samples Is Nothing OrElse count <= 0 Then Return
        ' Single writer thread — plain writes to the tail are safe.
        Dim wi = Threading.Interlocked.Read(_writeIndex)
        For i = 0 To count - 1
            ' With capacity 8, index 13 And 7 gives slot 5.
            _buffer(CInt((wi + i) And _mask)) = samples(offset + i)
        Next
        ' The index is published only after every sample is stored, so the reader never counts a
        ' slot before it holds data.
        Threading.Interlocked.Add(_writeIndex, count)
    End Sub

    ''' <summary>
    '''     Read up to <paramref name="count"/> samples into
    '''     <paramref name="dest"/> starting at <paramref name="offset"/>.
    '''     Returns the actual number of samples read (0..count); the caller
    '''     must pad the remainder with silence.
    ''' </summary>
    Public Function Read(dest() As Short, offset As Integer,
                         count As Integer) As Integer
        ' Available is sampled once. Samples written after this point wait for the next Read.
        Dim n = Math.Min(Available, count)
        If n <= 0 Then Return 0
        ' Single reader — direct index math.
        Dim ri = Threading.Interlocked.Read(_readIndex)
        For i = 0 To n - 1
            dest(offset + i) = _buffer(CInt((ri + i) And _mask))
        Next
        ' Advanced after copying, so Available never includes slots still being read.
        Threading.Interlocked.Add(_readIndex, n)
        Return n
    End Function

    ''' <summary>
    '''     Advance the read index by <paramref name="k"/> samples without
    '''     copying, dropping the oldest audio.
    ''' </summary>
    Public Sub DropOldest(k As Integer)
        ' Negative k drops nothing, and the read index never moves past the write index.
        Dim d = Math.Min(Available, Math.Max(0, k))
        If d > 0 Then Threading.Interlocked.Add(_readIndex, d)
    End Sub

End Class
End Namespace
