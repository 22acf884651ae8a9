Imports Xunit

''' <summary>
''' ApiProject.CreateByXML refuses project XML it cannot act on before anything is saved, and says
''' so in its return value.
''' </summary>
Public Class ApiProjectTests

    Private Const ManagerId As String = "{6F9619FF-8B86-D011-B42D-00C04FC964FF}"

    ' The sections SetPropertiesByXML looks for besides iUpdate: a custom field and the metadata switch.
    Private Const Sections As String = "<udf><fields><fielditem><cptext name=""Code"" value=""A1""/></fielditem></fields></udf><BypassMetadataCheck>1</BypassMetadataCheck>"

    Private Shared Function CreateByXML(ByVal projectXml As String, ByVal sId As String) As Integer
        Dim project As New ApiProject()
        Return project.CreateByXML(ManagerId, "<root><Project>" & projectXml & "</Project></root>", False, sId)
    End Function

    <Fact>
    Public Sub CreateByXML_ReturnsAnErrorForXmlItRefuses()
        ' An Add whose ProjectId differs from the id given.
        Assert.Equal(ApiErrors.IdInvalidParamSet, CreateByXML("<ProjectId>{11111111-2222-3333-4444-555555555555}</ProjectId><Name>P</Name><iUpdate>1</iUpdate>" & Sections,
                                                              "{66666666-7777-8888-9999-000000000000}"))
        ' A Delete, which CreateByXML does not do.
        Assert.Equal(ApiErrors.IdInvalidParamSet, CreateByXML("<Name>P</Name><iUpdate>3</iUpdate>" & Sections, ""))
        ' Project values it could not read (here the sections are missing): nothing is created.
        Assert.Equal(-15, CreateByXML("<Name>P</Name><iUpdate>1</iUpdate>", ""))
    End Sub

End Class
