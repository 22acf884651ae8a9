Imports System

Namespace Enumerations
	''' <summary>
	''' Sepecifies the database provider type
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Enum CPDBProviderType As Byte

		'''<summary>
		''' Represent that database provider is SQL
		''' </summary>
		SQL
	End Enum

End Namespace
