' Exposes function-skill operations as a service by forwarding each call, with its arguments
' unchanged, to one BrareLia.FunctionSkill instance and returning that call's result as is.
Namespace WCF
Public Class FunctionSkill
  Implements IFunctionSkill
  ''' <summary>
  ''' ReadOnly and set only in the constructor, so every call on this service object reaches the
  ''' same inner instance.
  ''' </summary>
  Private ReadOnly _functionSkill As BrareLia.FunctionSkill

  Public Sub New()
    _functionSkill = New BrareLia.FunctionSkill()
  End Sub


    Public Function GetFunctionSkills(sFunctionId As String) As BrareLia.FunctionSkill.WSFunctionSkillArray Implements IFunctionSkill.GetFunctionSkills
        Return _functionSkill.GetFunctionSkills(sFunctionId)
    End Function

    Public Function Save(sFunctionId As String, myFunctionSkills() As CysaLia.ApiFunctionSkill) As WSInt32 Implements IFunctionSkill.Save
        Return _functionSkill.Save(sFunctionId, myFunctionSkills)
    End Function

    Public Function ToXml(oFunctionSkill As CysaLia.ApiFunctionSkill) As WSXmlNode Implements IFunctionSkill.ToXml
        Return _functionSkill.ToXml(oFunctionSkill)
    End Function

End Class
End Namespace
