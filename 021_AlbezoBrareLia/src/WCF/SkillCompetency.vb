' Exposes skill competency operations as a WCF service by forwarding each call to one
' business-layer SkillCompetency object created in the constructor. Every method passes its
' arguments through unchanged and returns that object's result as is.
Imports System.ServiceModel
Imports Albezo.CysaLia
Namespace WCF
	<ServiceBehavior(Namespace:="Albezo.BrareLia")> 
	Public Class SkillCompetency
		Implements ISkillCompetency

		ReadOnly _skillCompetency As Albezo.BrareLia.SkillCompetency

		Public Sub New()
			_skillCompetency = New Albezo.BrareLia.SkillCompetency()
		End Sub

		Public Function Add(ByVal mySkillCompetency As ApiSkillCompetency) As WSString Implements ISkillCompetency.Add
			Return _skillCompetency.Add(mySkillCompetency)
		End Function

		Public Function Update(ByVal mySkillCompetency As ApiSkillCompetency) As WSInt32 Implements ISkillCompetency.Update
			Return _skillCompetency.Update(mySkillCompetency)
		End Function

		Public Function GetSkillCompetencies(ByVal sSkillId As String) As WSDataSet Implements ISkillCompetency.GetSkillCompetencies
			Return _skillCompetency.GetSkillCompetencies(sSkillId)
		End Function

		''' <summary>
		''' The return type is the wrapped class's nested WSSkillCompetency, so changing that class
		''' changes this contract.
		''' </summary>
		Public Function GetSkillCompetency(ByVal sSkillCompetencyId As String) As BrareLia.SkillCompetency.WSSkillCompetency Implements ISkillCompetency.GetSkillCompetency
			Return _skillCompetency.GetSkillCompetency(sSkillCompetencyId)
		End Function
	End Class
End Namespace
