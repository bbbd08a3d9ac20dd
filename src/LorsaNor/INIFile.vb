Option Strict Off
Option Explicit On
Namespace LorsaNor
''' <summary>
''' Wraps one INI file through the kernel32 ANSI profile functions. The path is set once in the
''' constructor and every call works on that file.
''' </summary>
Public Class INIFile
	'---------------------------------------------------------------------------------------
	' Module    : INIFile
	' DateTime  : 03.06.2005 
	' Purpose   : Kapselt den Zugriff auf INI-Dateien.
	'---------------------------------------------------------------------------------------
	
#Region "Deklarationen"
	
	'Wird beim erzeugen der Instanz gefüllt
	Private mstrFilename As String
	
	'Die nachfolgenden drei Funktionen sind notwendig um beim
	'schreiben/lesen von Strings und ganzahligen Werten ohne weitere Konvertierung
	'mit der INI-Datei zu arbeiten.
	'Die Unterschiedlichen Konstruktionen der Public-Funktionen WriteString/ReadString
	'WriteInteger/ReadInteger sind notwendig, Uberladungen mit zb. optionalen Parametern
	'sind VB6 nicht möglich. Will man jedoch diese Konstruktion aufbohren hat man mit
	'gänzlich unbegründeten und abstrusen Fehlermeldungen seitens der IDE zu kämpfen.
	'Kurz um; Nur WriteInteger kann gleich String akzeptieren. ReadInteger nicht.
	'Wollte man dann mit nur Read/Write-Funktionen für Strings und Integer arbeiten,
	'konnte man die Instanz des INIFile nicht als globale deklarieren, d.h. die meisten
	'der Abhängigkeiten wären wieder aufgehoben. Das nimmt einem dann die Lust an
	'der Klasse weiter zu werkeln.
	
	
	'Speichert einen String in einer INI-Datei ab
	Private Declare Ansi Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" ( _
		ByVal lpApplicationName As String,  _
		ByVal lpKeyName As String,  _
		ByVal lpString As String,  _
		ByVal lpFileName As String) As Integer
	
	'Hollt einen String aus einer INI-Datei
	Private Declare Ansi Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" ( _
		ByVal lpApplicationName As String,  _
		ByVal lpKeyName As String,  _
		ByVal lpDefault As String,  _
		ByVal lpReturnedString As System.Text.StringBuilder,  _
		ByVal nSize As Integer,  _
		ByVal lpFileName As String) As Integer
	
	'Holt ein Long aus einer INI-Datei
	Private Declare Ansi Function GetPrivateProfileInt Lib "kernel32.dll" Alias "GetPrivateProfileIntA" ( _
		ByVal lpApplicationName As String,  _
		ByVal lpKeyName As String,  _
		ByVal nDefault As Integer,  _
		ByVal lpFileName As String) As Integer
	
	'Leert den Zwischenspeicher einer INI-Datei
	Private Declare Ansi Function FlushPrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" ( _
		ByVal lpApplicationName As Integer,  _
		ByVal lpKeyName As Integer,  _
		ByVal lpString As Integer,  _
		ByVal lpFileName As String) As Integer

	'Holt die Werte eines Abschnitts als ein großer String
	Private Declare Ansi Function GetPrivateProfileSection Lib "kernel32.dll" Alias "GetPrivateProfileSectionA" ( _
		ByVal lpAppName As String,  _
		ByVal lpReturnedString As IntPtr, _
		ByVal nSize As Integer,  _
		ByVal lpFilename As String) As Integer
	
	''' <summary>
	''' The error code is only written to the debug log. It never changes what a method returns.
	''' </summary>
	Private Declare Function GetLastError Lib "kernel32" () As Integer
	
#End Region
	
#Region "Methoden"
	
	Public Function WriteString(ByRef Section As String, ByRef Key As String, ByRef Value As String) As Boolean
		'Liefert True wenn alles geklappt hat
		
		Dim lngReturn As Integer
		
		PSDebug.Append("Start INIFile.WriteString (" & Section & "," & Key & "," & Value & ")", DebugMode.Normal, DebugIndent.None)
		
		' The API returns nonzero on success and 0 on failure. A key of Nothing removes the whole
		' section, and a value of Nothing removes the key.
		lngReturn = WritePrivateProfileString(Section, Key, Value, mstrFilename)
		
		PSDebug.Append("Return value : " & lngReturn.ToString & ",error code : " & GetLastError.ToString, DebugMode.Normal, DebugIndent.None)
		
		' Every write is followed by a flush so other programs can change the file. The flush
		' result is ignored.
		Call Flush()
		
		' A nonzero return becomes True and 0 becomes False.
		WriteString = CBool(lngReturn)
	End Function
	
	Public Function ReadString(ByRef Section As String, ByRef Key As String, ByRef [Default] As String) As String
		'Liefert den gefunden Wert. Dieser kann auch <Default> sein
		
		Dim Value As String = ""
		Dim lngReturn As Integer
		
		PSDebug.Append("Start INIFile.ReadString (" & Section & "," & Key & "," & [Default] & ")", DebugMode.Normal, DebugIndent.Indent)
		
		lngReturn = 0
		' The buffer holds 256 characters, so a longer value comes back cut to 255 characters.
		Dim SB As New System.Text.StringBuilder(256)
		' If the key is missing, the API copies Default into the buffer. The return value counts
		' the copied characters without the closing null. Example: missing key with Default "abc"
		' returns 3 and gives "abc".
		lngReturn = GetPrivateProfileString(Section, Key, [Default], SB, SB.Capacity, mstrFilename)
		PSDebug.Append("Read " & lngReturn.ToString & " chars, error code : " & GetLastError.ToString, DebugMode.Normal, DebugIndent.None)
		' A return of 0 means an empty value or an empty Default. In that case the result is "",
		' not Nothing.
		If lngReturn > 0 Then
			Value = Left(SB.ToString, lngReturn)
		End If
		
		PSDebug.Append("Finish INIFile.ReadString (" & Section & "," & Key & "," & [Default] & ")", DebugMode.Normal, DebugIndent.Outdent)
		ReadString = Value
	End Function
	
	Public Function WriteInteger(ByRef Section As String, ByRef Key As String, ByRef Value As Integer) As Boolean
		'Liefert True wenn alles geklappt hat
		
		Dim lngReturn As Integer
		
		PSDebug.Append("Start INIFile.WriteInteger (" & Section & "," & Key & "," & CStr(Value) & ")", DebugMode.Normal, DebugIndent.None)
		
		lngReturn = WritePrivateProfileString(Section, Key, Value.ToString, mstrFilename)
		
		PSDebug.Append("Return value : " & lngReturn.ToString & ",error code : " & GetLastError.ToString, DebugMode.Normal, DebugIndent.None)
		Call Flush()
		WriteInteger = CBool(lngReturn)
	End Function
	
	''' <summary>
	''' A missing key gives Default. Otherwise the API parses the leading digits, so "12abc" gives
	''' 12 and text with no digits gives 0.
	''' </summary>
	Public Function ReadInteger(ByRef Section As String, ByRef Key As String, ByRef [Default] As Integer) As Integer
		'Liefert den gefunden Wert. Dieser kann auch <Default> sein
		
		ReadInteger = GetPrivateProfileInt(Section, Key, [Default], mstrFilename)
		
	End Function
	
	Public Function WriteBoolean(ByRef Section As String, ByRef Key As String, ByRef Value As Boolean) As Boolean
		'Liefert True wenn alles geklappt hat
		
		Dim lngReturn As Integer
		
		PSDebug.Append("Start INIFile.WriteBoolean (" & Section & "," & Key & "," & CStr(Value) & ")", DebugMode.Normal, DebugIndent.None)
		
		' CInt of a Boolean in VB gives -1 for True and 0 for False, so "-1" or "0" is stored.
		lngReturn = WritePrivateProfileString(Section, Key, CInt(Value).ToString, mstrFilename)
		
		PSDebug.Append("Return value : " & lngReturn.ToString & ",error code : " & GetLastError.ToString, DebugMode.Normal, DebugIndent.None)
		
		Call Flush()
		
		WriteBoolean = CBool(lngReturn)
	End Function
	
	Public Function ReadBoolean(ByRef Section As String, ByRef Key As String, ByRef [Default] As Boolean) As Boolean
		'Liefert den gefunden Wert. Dieser kann auch <Default> sein
		
		PSDebug.Append("Start INIFile.ReadBoolean (" & Section & "," & Key & "," & CStr([Default]) & ")", DebugMode.Normal, DebugIndent.None)
		
		' Any nonzero number read becomes True and 0 becomes False. A True default is passed as
		' -1.
		ReadBoolean = CBool(GetPrivateProfileInt(Section, Key, CInt([Default]), mstrFilename))
	End Function
	
	Public Function ReadSection(ByRef Section As String) As String()
		'Liefert die KeyValue-Paare eines Abschnitts als Array.
		
		Dim Buffer As Char
		Dim lpReturnedString As IntPtr
		Dim lngRetCode As Integer
		Dim strReturn As String = ""
		
		' A missing file returns Nothing, so callers must check for Nothing before using the
		' array.
		If My.Computer.FileSystem.FileExists(mstrFilename) Then
			' The size is counted in characters, and the ANSI call writes one byte per character.
			lpReturnedString = System.Runtime.InteropServices.Marshal.AllocHGlobal(10000 * System.Runtime.InteropServices.Marshal.SizeOf(Buffer))
			' The data arrives as "key=value" entries, each ending in a null, with one more null
			' after the last. The return value leaves out that final null.
			lngRetCode = GetPrivateProfileSection(Section, lpReturnedString, 10000, mstrFilename)
			Dim lngCount As Integer = 0
			' Example: "a=1\0b=2\0\0" returns 8. The loop reads bytes 0 to 8, so both closing
			' nulls are included.
			For lngCount = 0 To lngRetCode
				' Each byte becomes the character with the same code. Bytes above 127 are
				' therefore read as Latin-1, not through the ANSI code page used by ReadString.
				strReturn &= Convert.ToChar(System.Runtime.InteropServices.Marshal.ReadByte(lpReturnedString, lngCount))
			Next lngCount
			' The buffer must stay allocated until the loop has finished copying.
			System.Runtime.InteropServices.Marshal.FreeHGlobal(lpReturnedString)
			' Removing the double null lets the example give {"a=1","b=2"} with no trailing empty
			' entries. An empty section still returns an array, not Nothing.
			strReturn = strReturn.Replace(vbNullChar & vbNullChar, "")
			Return Split(strReturn, vbNullChar)
		Else
			Return Nothing
		End If
		
	End Function
	
	Private Sub Flush()
		'At least on Win95-based OSes, the GetPrivateProfileINT-function
		'keeps the INI-File open, so it can't be modified by other apps.
		'In oder to suppress this you have to call this function with 0's.
		Call FlushPrivateProfileString(0, 0, 0, mstrFilename)
	End Sub
	
#End Region
	
#Region "Konstruktor/Destruktor"
	
	
	'Konstruktor
	Public Sub New(ByVal Filename As String)
		
		' If the name has no full path, the profile API looks for the file in the Windows
		' directory.
		mstrFilename = Filename
		
	End Sub
	
#Region "Eigenschaften"
	
	''' <summary>
	''' The file cannot be changed after construction. A different file needs a new instance.
	''' </summary>
	Public ReadOnly Property FileName() As String
		Get
			FileName = mstrFilename
		End Get
	End Property
	
#End Region
	
#End Region
End Class
End Namespace
