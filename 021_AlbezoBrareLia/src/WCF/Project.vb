Namespace WCF
Public Class Project
  Implements IProject
  ''' <summary>
  ''' ReadOnly and assigned only in the constructor, so all calls share this one inner object.
  ''' </summary>
  Private ReadOnly _project As Albezo.BrareLia.Project
  Public Sub New()

    _project = New Albezo.BrareLia.Project()

  End Sub

    Public Function GetById(sId As String) As BrareLia.Project.WSProject Implements IProject.GetById
        Return _project.GetById(sId)
    End Function

    ''' <summary>
    ''' sId is ByRef and comes first; an id set by the inner Add can flow back to the caller.
    ''' </summary>
    Public Function Add(ByRef sId As String, oProject As CysaLia.ApiProject) As WSInt32 Implements IProject.Add
        Return _project.Add(sId, oProject)
    End Function

    Public Function Delete(sId As String) As WSInt32 Implements IProject.Delete
        Return _project.Delete(sId)
    End Function

    Public Function Exists(sId As String) As WSBoolean Implements IProject.Exists
        Return _project.Exists(sId)
    End Function

    Public Function Update(oProject As CysaLia.ApiProject) As WSInt32 Implements IProject.Update
        Return _project.Update(oProject)
    End Function

    ''' <summary>
    ''' iRetRows is a Short and is passed on as is, together with the customer and engagement
    ''' filters.
    ''' </summary>
    Public Function GetList(sCustomerId As String, sEngagementId As String, iRetRows As Short) As WSDataSet Implements IProject.GetList
        Return _project.GetList(sCustomerId, sEngagementId, iRetRows)
    End Function

    Public Function GetManager(sProjectId As String) As WSDataSet Implements IProject.GetManager
        Return _project.GetManager(sProjectId)
    End Function

    ''' <summary>
    ''' Takes the manager id, the XML and a flag to ignore warnings, and returns an id through ByRef
    ''' sId. CreateByXMLTemplate below takes no input and returns a string.
    ''' </summary>
    Public Function CreateByXML(sManagerId As String, sXML As String, bIgnoreWarning As Boolean, ByRef sId As String) As WSInt32 Implements IProject.CreateByXML
        Return _project.CreateByXML(sManagerId, sXML, bIgnoreWarning, sId)
    End Function

    Public Function CreateByXMLTemplate() As WSString Implements IProject.CreateByXMLTemplate
        Return _project.CreateByXMLTemplate()
    End Function

    Public Function GetUDF(retOption As Base.UIBase.CPUDFReturnType, entityId As String, actionResourceId As String) As WSString Implements IProject.GetUDF
        Return _project.GetUDF(retOption, entityId, actionResourceId)
    End Function

    Public Function GetUDFCodeOptions(sProjectId As String, codeName As String, searchString As String) As WSString Implements IProject.GetUDFCodeOptions
        Return _project.GetUDFCodeOptions(sProjectId, codeName, searchString)
    End Function

    Public Function SaveUDF(sxmlUDF As String, needValidate As Boolean, bypassMetadata As Base.UIBase.CPMetadataCheck) As WSInt32 Implements IProject.SaveUDF
        Return _project.SaveUDF(sxmlUDF, needValidate, bypassMetadata)
    End Function

    ''' <summary>
    ''' GetBaselineHistory reads by project id and SaveBaseline writes by the same id; both go
    ''' straight to the inner object.
    ''' </summary>
    Public Function GetBaselineHistory(sProjectId As String) As WSDataSet Implements IProject.GetBaselineHistory
        Return _project.GetBaselineHistory(sProjectId)
    End Function

    Public Function SaveBaseline(sProjectId As String) As WSInt32 Implements IProject.SaveBaseline
        Return _project.SaveBaseline(sProjectId)
    End Function

    Public Function GetIdByUDFText(sUDFField As String, sUDFValue As String) As WSString Implements IProject.GetIdByUDFText
        Return _project.GetIdByUDFText(sUDFField, sUDFValue)
    End Function

    ''' <summary>
    ''' The order is XML first, then project id, the same order as Request.UpdateByXML.
    ''' </summary>
    Public Function UpdateByXML(xml As String, projectId As String) As WSInt32 Implements IProject.UpdateByXML
        Return _project.UpdateByXML(xml, projectId)
    End Function

End Class
End Namespace
