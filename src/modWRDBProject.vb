Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Friend Module modWRDBProject
	' this is internal/protected as there is no businessobject assembly reference
	Friend Const REGAPP As String = "WRDB6"

	''' <summary>
	''' Returns a new column to add to a data table
	''' </summary>
	Friend Function NewColumn(ColumnName As String, Caption As String, DataType As System.Type, Optional MaxLength As Integer = 0, Optional DefaultValue As Object = Nothing) As DataColumn
		Dim col As New DataColumn
		With col
			.ColumnName = ColumnName
			.Caption = Caption
			.DataType = DataType
			.DefaultValue = If(DefaultValue Is Nothing, DBNull.Value, DefaultValue)
			If DataType Is GetType(String) Then .MaxLength = MaxLength
		End With
		Return col
	End Function

	''' <summary>
	''' Encrypts the password, without a random element; used to store value in database
	''' </summary>
	Friend Function EncryptText(strText As String) As String
		Return Encrypt(strText, "&%#@?,:*")
	End Function

	''' <summary>
	''' Decrypts the password that was previously encrypted with EncryptText
	''' </summary>
	<DebuggerStepThrough>
	Friend Function DecryptText(strText As String) As String
		Try
			Return Decrypt(strText, "&%#@?,:*")
		Catch ex As Exception
			Return ""
		End Try
	End Function

	''' <summary>
	''' Encrypts strText using strEncrKey; called by EncryptText
	''' </summary>
	Private Function Encrypt(strText As String, strEncrKey As String) As String
		' Check for null value
		If strText = "" Then
			Return ""
		End If

		Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
		Dim byKey() As Byte = Encoding.UTF8.GetBytes(Left(strEncrKey, 8))

		Dim des As New DESCryptoServiceProvider()
		Dim inputByteArray() As Byte = Encoding.UTF8.GetBytes(strText)

		Dim ms As New MemoryStream()
		Dim cs As New CryptoStream(ms, des.CreateEncryptor(byKey, IV), CryptoStreamMode.Write)
		cs.Write(inputByteArray, 0, inputByteArray.Length)
		cs.FlushFinalBlock()

		Return Convert.ToBase64String(ms.ToArray())
	End Function

	''' <summary>
	''' Decrypts strText using sDEcrKey; called by DecryptText
	''' </summary>
	<DebuggerStepThrough>
	Private Function Decrypt(strText As String, sDecrKey As String) As String
		' Check for null value
		If strText = "" Then
			Return ""
		End If

		Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
		Try
			Dim byKey() As Byte = Encoding.UTF8.GetBytes(Left(sDecrKey, 8))
			Dim des As New DESCryptoServiceProvider()
			Dim inputByteArray() As Byte = Convert.FromBase64String(strText)
			Dim ms As New MemoryStream()
			Dim cs As New CryptoStream(ms, des.CreateDecryptor(byKey, IV), CryptoStreamMode.Write)
			cs.Write(inputByteArray, 0, inputByteArray.Length)
			cs.FlushFinalBlock()
			Return Encoding.UTF8.GetString(ms.ToArray())
		Catch e As Exception
			Throw New ApplicationException("Unable to decrypt password; please respecify.")
		End Try

	End Function

	''' <summary>
	''' Returns the array as a comma-separated string of trimmed items
	''' </summary>
	Friend Function ArrayToCSV(ar As String()) As String
		Dim strOut = ""
		For Each s In ar
			strOut &= IIf(strOut = "", "", ",") & s.Trim
		Next
		Return strOut
	End Function

	''' <summary>
	''' Returns the DefaultValue if the Value param looks null (e.g. DBNULL, Nothing, "", <NULL>, DateTime.MinValue, int.MinValue)
	''' </summary>
	Friend Function TestNull(ByVal Value As Object, Optional ByVal DefaultValue As Object = Nothing) As Object
		If IsDBNull(Value) OrElse IsNothing(Value) OrElse (TypeOf Value Is String AndAlso String.IsNullOrEmpty(Value)) OrElse (TypeOf Value Is String AndAlso Value.ToString.ToUpper = "<NULL>") OrElse (TypeOf Value Is DateTime AndAlso Value = DateTime.MinValue) OrElse (IsNumeric(Value) AndAlso (Value = Integer.MinValue OrElse Value = Single.MinValue)) Then
			Return DefaultValue
		End If
		Return Value
	End Function

	''' <summary>
	''' Replaces Value (passed by ref) with DefaultValue if it look empty (e.g. DBNull, Nothing, "", DateTime.MinValue)
	''' </summary>
	Friend Sub SetIfNull(ByRef Value As Object, ByVal DefaultValue As Object)
		If IsDBNull(Value) OrElse IsNothing(Value) OrElse (TypeOf Value Is String AndAlso Value = "") Then
			Value = DefaultValue
		End If
	End Sub
End Module
