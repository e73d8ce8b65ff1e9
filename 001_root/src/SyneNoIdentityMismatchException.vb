Imports System.Security.Cryptography
Imports System.Text.Json
''' <summary>
''' Deriving from CryptographicException lets existing cryptographic catch blocks also catch this
''' mismatch.
''' </summary>
Public NotInheritable Class SyneNoIdentityMismatchException
	Inherits CryptographicException
	''' <summary>
	''' Превод: Идентитетот се разликува од TPM-клучот врзан со тековниот Windows-клуч.
	''' </summary>
	Public Sub New()
		' Every instance carries this fixed message.
		MyBase.New("Зачуваниот идентитет е врзан за друг TPM клуч. Потребно е ново барање за дозвола со тековниот Windows-клуч.")
	End Sub
End Class
