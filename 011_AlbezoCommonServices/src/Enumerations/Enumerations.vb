Imports System

Namespace Enumerations

	''' <summary>
	''' Define the seach method of the duplication
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Enum CPDuplicateType As Byte

		''' <summary>
		''' Not Check Duplicate Value
		''' </summary>
		NotCheck

		''' <summary>
		''' Warn If Duplicate Field Value
		''' </summary>
		WarnIfDuplicate

		''' <summary>
		''' Reject If Duplicate Field Value
		''' </summary>
		RejectIfDuplicate

		''' <summary>
		''' Warn If Similar Field Value
		''' </summary>
		WarnIfSimilar

		''' <summary>
		''' Reject on a duplicate value (the API metadata check's setting; no caller shows its number).
		''' </summary>
		cpsonError = 4
	End Enum


	''' <summary>
	''' PSO is 0 and ITD is 1 by position, so reordering changes stored values.
	''' </summary>
	Public Enum CPProfileType As Byte
		PSO
		ITD
	End Enum

	''' <summary>
	''' Specify the entity types present in Albezo
	''' </summary>
	''' <remarks>Partial list of entities are present in this enumeration</remarks>
	Public Enum CPEntity As Byte
		''' <summary>
		''' This entity represents the entities for which @EntityName is not known/set
		''' </summary>
		''' <remarks>For CP 2.0 XP enhancements, new enumerations must be represented by integer values not by zero</remarks>
		UnKnown =0

		''' <summary>
		''' This entity represents the Resource class or its inherited classes
		''' </summary>
		Resource
 
		''' <summary>
		''' This entity represents the Customer class or its inherited classes
		''' </summary>
		Customer

		''' <summary>
		''' This entity represents the Engagement class or its inherited classes
		''' </summary>
		Engagement
		''' <summary>
		''' From here values are implicit: Project = 4, Task = 5 and so on, so inserting or
		''' reordering a member shifts every later value.
		''' </summary>
		Project
		Task
		TaskAssignment
		Time
		Expense
		Opportunity
		Product
		SupportDesk

		''' <summary>
		''' This entity represents the base Request class
		''' </summary>
		Request
		Contact

        Budget

        Invoice


		''' <summary>
		''' This entity represents the KnowledgeManagement class or its inherited classes
		''' </summary>
		''' <remarks></remarks>
		KnowledgeManagement
		Portfolio
		RequestTime
		RequestDemand
		ResourceAddress
		ResourceRate
		ResourcePayroll
		EngRevRec
		EngProduct
        EngProjectedResource
		EngSupport
		EngBillingRate
		EngHistoryRate
		EngFixedFee
		EngFixedFeeItem
		EngRequestBillingRule
		EngSplitBillingRule
		EngWorkCode
		EngWorkLocation
		Requisition
		FundingSource
		ResourceRequest
		''' <summary>
		''' OPPFROMPR is 38; new members belong after it. As a Byte enum, no value may exceed 255.
		''' </summary>
		OPPFROMPR

		''' <summary>
		''' Entities of the API layer (CysaLia), numbered on from OPPFROMPR.
		''' </summary>
		Workgroup
		AttachmentItem
		OppProduct
		OppFixedFee
		OppExpense
		OpportunityService
		EngProductSplitBillOverride

		' Further entities the API look-ups and metadata checks name; no caller shows their numbers.
		cpToken
		cpRequestHeader
		Employee
		CustomerContact
		ProjectBudget
		TimeSheet
		Empty
	End Enum
End Namespace
