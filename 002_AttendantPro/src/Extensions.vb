' Extension helpers for sorting lists, formatting audio formats and time spans, and reading
' contact information without exceptions.
Imports System.Linq
Imports NAudio.Wave

Public Module Extensions

    ''' <summary>
    ''' Sorts the specified collection.
    ''' </summary>
    ''' <param name="o">The collection that will be sorted.</param>
    ''' <remarks>There are faster algorithms (i.e. quicksort), but this
    ''' is easier to understand.</remarks>
    <System.Runtime.CompilerServices.Extension>
    Public Sub BubbleSort(o As IList)
        ' Each outer pass bubbles the largest remaining item to index i. For [3,1,2], pass i=2
        ' turns it into [1,3,2] and then [1,2,3]. An empty list skips the loop. Items must
        ' implement IComparable, otherwise the cast throws.
        For i = o.Count - 1 To 0 Step -1
            For j = 1 To i
                Dim objA = o(j - 1)
                Dim objB = o(j)
                If DirectCast(objA, IComparable).CompareTo(objB) > 0 Then
                    o.Remove(objA)
                    o.Insert(j, objA)
                End If
            Next
        Next
    End Sub

    <System.Runtime.CompilerServices.Extension>
    Function Describe(waveFormat As WaveFormat) As String
        ' For 44100 Hz stereo PCM, this returns "PCM 44.1kHz Stereo". Decimal.Divide keeps the
        ' fraction, and 8000 Hz gives "8kHz".
        Dim format As String = If(waveFormat.Encoding = WaveFormatEncoding.IeeeFloat, "IEEE Float", If(waveFormat.Encoding = WaveFormatEncoding.Pcm, "PCM", waveFormat.Encoding.ToString()))
        Dim channels = If(waveFormat.Channels = 1, "Mono", If(waveFormat.Channels = 2, "Stereo", waveFormat.Channels.ToString()))
        Return String.Format("{0} {1}kHz {2}", format, Decimal.Divide(waveFormat.SampleRate, 1000), channels)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Function ParseTimespanToMinuteSecond(ts As TimeSpan) As String
        ' Uses only the Minutes and Seconds components, so 1:05:07 becomes "05:07" and the hours
        ' are dropped.
        Return ts.Minutes.ToString.PadLeft(2, "0"c) & ":" & ts.Seconds.ToString.PadLeft(2, "0"c)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Function GetContactInformationSafe(LyncContact As Microsoft.Lync.Model.Contact, cit As Microsoft.Lync.Model.ContactInformationType) As Object
        Try
            If LyncContact IsNot Nothing Then
                ' Enum members with "Reserved" in their name are skipped and return Nothing
                ' without querying the contact.
                If Not cit.ToString.Contains("Reserved") Then
                    Return LyncContact.GetContactInformation(cit)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

        Catch ex As Microsoft.Lync.Model.ItemNotFoundException
            Return Nothing
        Catch ex As Exception
            ' Any failure returns Nothing, so callers must handle Nothing rather than catch
            ' exceptions.
            Return Nothing
        End Try
    End Function

End Module
