Namespace SyvoNia.AlvoTra
    ''' <summary>
    ''' The valid range a history chart or table is drawn against. Both ends are inclusive; an end
    ''' that is Nothing is open.
    ''' </summary>
    Friend Class HistoryLimit
        Public Min As Double?
        Public Max As Double?

        ''' <summary>
        ''' Reads the two ends as invariant numbers. A blank or non-numeric end stays open; Nothing
        ''' when neither end is given, so no limit applies.
        ''' </summary>
        Public Shared Function FromParts(ByVal minText As String, ByVal maxText As String) As HistoryLimit
            Dim hl As New HistoryLimit
            Dim d As Double
            If Double.TryParse(If(minText, "").Trim, Globalization.NumberStyles.Float, Database_Utils.P, d) Then hl.Min = d
            If Double.TryParse(If(maxText, "").Trim, Globalization.NumberStyles.Float, Database_Utils.P, d) Then hl.Max = d
            If (Not hl.Min.HasValue) AndAlso (Not hl.Max.HasValue) Then Return Nothing
            Return hl
        End Function

        Public Function Accepts(ByVal v As Double) As Boolean
            If Min.HasValue AndAlso v < Min.Value Then Return False
            If Max.HasValue AndAlso v > Max.Value Then Return False
            Return True
        End Function
    End Class
End Namespace
