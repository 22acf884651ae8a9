Imports Albezo.CysaLia

Namespace WCF
    Public Class ExchangeRate
        Implements IExchangeRate

        Private ReadOnly _exchangeRate As New BrareLia.ExchangeRate()


#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'ExchangeRate.Add(ApiExchangeRate)'
        Public Function Add(oExchangeRate As ApiExchangeRate) As WSString Implements IExchangeRate.Add
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'ExchangeRate.Add(ApiExchangeRate)'
            Return _exchangeRate.Add(oExchangeRate)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'ExchangeRate.Update(ApiExchangeRate)'
        Public Function Update(oExchangeRate As ApiExchangeRate) As WSInt32 Implements IExchangeRate.Update
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'ExchangeRate.Update(ApiExchangeRate)'
            Return _exchangeRate.Update(oExchangeRate)
        End Function

        Public Function GetExchangeRateId(BaseCurrencyCode As String, ToCurrencyCode As String, SDate As Date) As WSString Implements IExchangeRate.GetExchangeRateId
            Return _exchangeRate.GetExchangeRateId(BaseCurrencyCode, ToCurrencyCode, SDate)
        End Function


        Public Function GetExchangeRateByDate(BaseCurrencyCode As String, ToCurrencyCode As String, SDate As Date) As WSString Implements IExchangeRate.GetExchangeRateByDate
            Return _exchangeRate.GetExchangeRateByDate(BaseCurrencyCode, ToCurrencyCode, SDate)
        End Function


        Public Function GetExRate(sBaseCurr As String, sToCurr As String, ActionDate As Date) As BrareLia.ExchangeRate.WSExchangeRate Implements IExchangeRate.GetExRate
            Return _exchangeRate.GetExRate(sBaseCurr, sToCurr, ActionDate)
        End Function
    End Class
End Namespace
