' Exposes skill creation, update and lookup by forwarding each call unchanged to one
' BrareLia.Skill instance built in the constructor.
Namespace WCF
Public Class Skill
  Implements ISkill
  Private ReadOnly _skill As BrareLia.Skill

  Public Sub New()
    _skill = New BrareLia.Skill()
  End Sub


    ''' <summary>
    ''' Add returns a WSString while Update returns a WSInt32, each as the inner call gives it.
    ''' </summary>
    Public Function Add(mySkill As CysaLia.ApiSkill) As WSString Implements ISkill.Add
        Return _skill.Add(mySkill)
    End Function

    Public Function Update(mySkill As CysaLia.ApiSkill) As WSInt32 Implements ISkill.Update
        Return _skill.Update(mySkill)
    End Function

    ''' <summary>
    ''' Skills are listed per skill category id.
    ''' </summary>
    Public Function GetSkills(sSkillCategoryId As String) As WSDataSet Implements ISkill.GetSkills
        Return _skill.GetSkills(sSkillCategoryId)
    End Function

    Public Function GetSkill(sSkillId As String) As BrareLia.Skill.WSSkill Implements ISkill.GetSkill
        Return _skill.GetSkill(sSkillId)
    End Function

End Class
End Namespace
