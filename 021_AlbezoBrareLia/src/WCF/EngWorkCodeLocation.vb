Imports Albezo.CysaLia

Namespace WCF
    Public Class EngWorkCodeLocation
        Implements IEngWorkCodeLocation


        Private ReadOnly _engWorkCodeLocation As New BrareLia.EngWorkCodeLocation()

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngWorkCodeLocation.GetWorkCode(String)'
        Public Function GetWorkCode(sEngagementId As String) As BrareLia.EngWorkCodeLocation.WSEngWorkCode Implements IEngWorkCodeLocation.GetWorkCode
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngWorkCodeLocation.GetWorkCode(String)'
            Return _engWorkCodeLocation.GetWorkCode(sEngagementId)
        End Function

        Public Function GetWorkCodeXmlStructure() As WSString Implements IEngWorkCodeLocation.GetWorkCodeXmlStructure
            Return _engWorkCodeLocation.GetWorkCodeXmlStructure()
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngWorkCodeLocation.SaveWorkCode(ApiEngWorkCode)'
        Public Function SaveWorkCode(oApiEngWorkCode As ApiEngWorkCode) As WSInt32 Implements IEngWorkCodeLocation.SaveWorkCode
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngWorkCodeLocation.SaveWorkCode(ApiEngWorkCode)'
            Return _engWorkCodeLocation.SaveWorkCode(oApiEngWorkCode)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngWorkCodeLocation.GetWorkLocation(String)'
        Public Function GetWorkLocation(sEngagementId As String) As BrareLia.EngWorkCodeLocation.WSEngWorkLocation Implements IEngWorkCodeLocation.GetWorkLocation
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngWorkCodeLocation.GetWorkLocation(String)'
            Return _engWorkCodeLocation.GetWorkLocation(sEngagementId)
        End Function

        Public Function GetWorkLocationXmlStructure() As WSString Implements IEngWorkCodeLocation.GetWorkLocationXmlStructure
            Return _engWorkCodeLocation.GetWorkLocationXmlStructure()
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngWorkCodeLocation.SaveWorkLocation(ApiEngWorkLocation)'
        Public Function SaveWorkLocation(oApiEngWorkLocation As ApiEngWorkLocation) As WSInt32 Implements IEngWorkCodeLocation.SaveWorkLocation
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngWorkCodeLocation.SaveWorkLocation(ApiEngWorkLocation)'
            Return _engWorkCodeLocation.SaveWorkLocation(oApiEngWorkLocation)
        End Function
    End Class
End Namespace
