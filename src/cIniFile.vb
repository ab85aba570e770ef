''' <summary>
''' Stores and reads string values in an INI file through the Windows profile API, using IniFilePath
''' as the file for every call. WriteValue hands its arguments straight to
''' WritePrivateProfileStringW. GetValue reads through a fixed buffer and cuts the result to the
''' length the API reports.
''' </summary>
Public Class cIniFile

#Region "API Functions"
	Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, _
								ByVal lpKeyName As String, _
								ByVal lpString As String, _
								ByVal lpFileName As String) As Integer
	Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, _
								ByVal lpKeyName As String, _
								ByVal lpDefault As String, _
								ByVal lpReturnedString As String, _
								ByVal nSize As Integer, _
								ByVal lpFileName As String) As Integer
#End Region

#Region " Properties "
	Public Property IniFilePath As String

	Public Property LastModified As Date
#End Region

#Region " Functions "
	Public Sub WriteValue(
					ByVal Section As String,
					ByVal PropertyName As String,
					ByVal PropertyValue As String)
		WritePrivateProfileString(Section, PropertyName, PropertyValue, IniFilePath)
	End Sub
	Function GetValue(
					ByVal Section As String,
					ByVal PropertyName As String,
					Optional ByVal DefaultValue As String = "") As String
		' Values longer than this 1024-character buffer come back truncated.
		Dim sPropertyValue As String = Space(1024)
		Dim lPropertyLength As Integer = Len(sPropertyValue)
		Dim lLength As Long = GetPrivateProfileString(Section, PropertyName, DefaultValue, sPropertyValue, lPropertyLength, IniFilePath)
		' The API returns the number of characters it copied, so Left drops the unused space
		' padding. A missing key yields DefaultValue.
		GetValue = Left(sPropertyValue, CInt(lLength))
	End Function
#End Region

End Class
