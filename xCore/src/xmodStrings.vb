Namespace xCore
Public Module xmodStrings

#Region " Repeat "

    ''' <summary> Returns a string of the character repeated the given number of times. </summary>
    ''' <param name="Ch">     The character to repeat. </param>
    ''' <param name="Number"> How many times to repeat it. </param>
    Public Function Repeat(ByVal Ch As Char, ByVal Number As Integer) As String
        Return New String(Ch, Number)
    End Function

#End Region

End Module
End Namespace
