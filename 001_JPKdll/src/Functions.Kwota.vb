Partial Public Class Functions

#Region "Public methods"

#Region "Added from IncomeRecord structure to function parameters"
    ''' <summary>
    ''' Returns the amount as dot-decimal text rounded to two places. For example, "1234,567" gives
    ''' "1234.57", and input that neither parse accepts gives "0".
    ''' </summary>
    Public Function Kwota(sKwota As String)
        Dim dKwota As Double = 0

        Try
            dKwota = Convert.ToDouble(sKwota.Replace(",", "."), CultureInfo.InvariantCulture)
        Catch ex As Exception
            Try
                dKwota = Convert.ToDouble(sKwota.Replace(".", ","), CultureInfo.GetCultureInfo("pl-PL"))
            Catch ex1 As Exception
                ' After this event, parsing stops and "0" is returned.
                RaiseEvent XmlCreationFailed("Błąd kwoty : " & ex.Message & ex.StackTrace)
            End Try
        End Try
        dKwota = Math.Round(dKwota, 2)
        ' The number is printed in the current culture, so the Replace turns a printed comma, as
        ' under pl-PL, back into a dot.
        Kwota = dKwota.ToString.Replace(",", ".")
    End Function
#End Region

#End Region

#Region "Private methods"
#End Region

End Class
