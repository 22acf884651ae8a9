Namespace Enumerations

	''' <summary>
	''' Specifies the type of check to be performed by the metadata. 
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Enum CPMetadataCheck As Byte

#Region " Enumerations "

		''' <summary>
		''' Specifies to check everything.
		''' </summary>
		CheckAll = 0

		''' <summary>
		''' Specifies to check only duplicate fields.
		''' </summary>
		OnlyDuplicate = 3

		''' <summary>
		''' Specifies to check only mandatory fields.
		''' </summary>
		OnlyMandatory = 2

		''' <summary>
		''' Specifies to bypass checking metadata.
		''' </summary>
		BypassAll = 1

#End Region
	End Enum

End Namespace
