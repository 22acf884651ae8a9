' Exposes skill-category creation, update and lookup by forwarding each call, arguments unchanged,
' to one BrareLia.SkillCategory instance built in the constructor.
Namespace WCF
Public Class SkillCategory
  Implements ISkillCategory
  Private ReadOnly _skillCategory As BrareLia.SkillCategory

  Public Sub New()
    _skillCategory = New BrareLia.SkillCategory()
  End Sub


    ''' <summary>
    ''' Add returns a WSString and Update a WSInt32, both exactly as the inner object returns them.
    ''' </summary>
    Public Function Add(mySkillCategory As CysaLia.ApiSkillCategory) As WSString Implements ISkillCategory.Add
        Return _skillCategory.Add(mySkillCategory)
    End Function

    Public Function Update(mySkillCategory As CysaLia.ApiSkillCategory) As WSInt32 Implements ISkillCategory.Update
        Return _skillCategory.Update(mySkillCategory)
    End Function

    ''' <summary>
    ''' GetSkillCategories takes no filter, while GetSkillCategory reads one category by id.
    ''' </summary>
    Public Function GetSkillCategories() As WSDataSet Implements ISkillCategory.GetSkillCategories
        Return _skillCategory.GetSkillCategories()
    End Function

    Public Function GetSkillCategory(sSkillCategoryId As String) As BrareLia.SkillCategory.WSSkillCategory Implements ISkillCategory.GetSkillCategory
        Return _skillCategory.GetSkillCategory(sSkillCategoryId)
    End Function

End Class
End Namespace
