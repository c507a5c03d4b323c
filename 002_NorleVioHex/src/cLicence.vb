Imports System.Security.Cryptography
Imports System.Xml
Imports System.Management
''' <summary>
''' Builds the licence state from an XML licence node and an activation key. Product details come
''' from ProductVersion, CheckKeyEx tests the licence key, and the activation key is decrypted and
''' its dates and MAC address are checked against this machine. On success the edition's modules are
''' copied into AvailableModules, and any failure leaves the object unlicenced.
''' </summary>
Friend Class aLicence

	''' <summary>
	''' Filled by ExtractActivationKeyEx, which never sets FullName, Organisation or IPAddress.
	''' </summary>
	Private Structure LicenceContent
		Dim Generated As String
		Dim LicenceKey As String
		Dim MACAddress As String
		Dim ExpiryDate As Date
		Dim VersionNumber As String

		Dim FullName As String
		Dim Organisation As String
		Dim IPAddress As String

	End Structure
	''' <summary>
	''' Module names enabled for this licence, keyed by name; ProductVersion.SetModules fills it and
	''' ModuleAvailable queries it.
	''' </summary>
	Private AvailableModules As New Collections.Specialized.ListDictionary
	Private _LicenceName As String
	Private _LicenceType As String
	Private _LicenceKey As String
	Private _Owner As String
	Private _Company As String
	Private _Licenced As Boolean
	Private _UpdatedOn As Date
	Private _RelicenceOn As Date
	Private _ExpiresOn As Date
	''' <summary>
	''' ProductVersion objects keyed by product code, filled by LoadVersions in the full
	''' constructor.
	''' </summary>
	Private Versions As New Collections.Specialized.ListDictionary

	''' <summary>
	''' Second multiplier that CheckKeyEx tries when the edition's own CRC does not produce the
	''' check segment.
	''' </summary>
	Private Const MASTERKEY_CRC As Integer = 1997

	Friend ReadOnly Property LicenceType() As String
		Get
			Return _LicenceType
		End Get
	End Property

	Friend ReadOnly Property LicenceName() As String
		Get
			Return _LicenceName
		End Get
	End Property

	Friend ReadOnly Property LicenceKey() As String
		Get
			Return _LicenceKey
		End Get
	End Property

	Friend ReadOnly Property Owner() As String
		Get
			Return _Owner
		End Get
	End Property
	Friend ReadOnly Property Company() As String
		Get
			Return _Company
		End Get
	End Property

	Friend ReadOnly Property Licenced() As Boolean
		Get
			Return _Licenced
		End Get
	End Property

	Friend ReadOnly Property UpdatedOn() As Date
		Get
			Return _UpdatedOn
		End Get
	End Property

	''' <summary>
	''' True once the current time passes _RelicenceOn, which is one day after the activation key's
	''' generation time; in the unlicenced state _RelicenceOn is construction time, so this becomes
	''' true almost at once.
	''' </summary>
	Friend ReadOnly Property NeedsUpdate() As Boolean
		Get
			Dim TS As TimeSpan = Now.Subtract(_RelicenceOn)
			Return (TS.TotalSeconds > 0)

		End Get
	End Property

	''' <summary>
	''' Keeps only the node's key attribute and leaves the object unlicenced, with no validation.
	''' </summary>
	Friend Sub New(ByVal Data As Xml.XmlElement)
		Unlicenced()
		_LicenceKey = Data.GetAttribute("key")
	End Sub
	''' <summary>
	''' Resets to the unlicenced state; the fresh empty AvailableModules makes ModuleAvailable
	''' return False for every name.
	''' </summary>
	Private Sub Unlicenced()
		_LicenceName = "UNLICENCED"
		_Licenced = False
		_ExpiresOn = Now()
		_UpdatedOn = Now()
		_RelicenceOn = Now()
		AvailableModules = New Collections.Specialized.ListDictionary
	End Sub
	''' <summary>
	''' Errors are caught at two levels: the outer handler covers loading versions and reading the
	''' node, where an unknown productcode gives Nothing for V so V.Name throws; the inner handler
	''' covers validation. Both log through Cfg and fall back to Unlicenced.
	''' </summary>
	Friend Sub New(ByVal ActivationKey As String, ByVal Cfg As HexConfig, ByVal LicenceNode As XmlElement)
		Try
			ProductVersion.LoadVersions(Versions)
			Dim V As ProductVersion = Versions(LicenceNode.GetAttribute("productcode"))
			_LicenceName = V.Name
			_LicenceType = V.ProductCode
			_LicenceKey = LicenceNode.GetAttribute("key")
			_Owner = LicenceNode.GetAttribute("name")
			_Company = LicenceNode.GetAttribute("company")
			Try

				' Any failed check throws here, so _Licenced is never set to True for an invalid
				' key.
				Dim CT As LicenceContent = ValidateLicenceEx(_LicenceKey, ActivationKey, V)
				_Licenced = True
				_UpdatedOn = CDate(CT.Generated)
				' Relicensing is due one day after generation, and the expiry is five days after,
				' matching the five-day window ValidateLicenceEx applies to Generated.
				_RelicenceOn = DateAdd(DateInterval.Day, 1, CDate(CT.Generated))
				_ExpiresOn = DateAdd(DateInterval.Day, 5, CDate(CT.Generated))

				V.SetModules(AvailableModules)

				' The activation key may carry a different licence key; if so it replaces the
				' stored one and is written back through Cfg.
				If CT.LicenceKey <> _LicenceKey Then
					_LicenceKey = CT.LicenceKey
					Cfg.UpdateLicenceKey(_LicenceKey)
				End If
			Catch ex As Exception
				Unlicenced()
				Cfg.WriteError(ex)
			End Try

		Catch ex As Exception
			Cfg.WriteError(ex)
			Unlicenced()
		End Try
	End Sub

	''' <summary>
	''' Checks run in order: licence key check segment, decryption of the activation key, stated
	''' expiry, generation-time window, then MAC address, and each failure throws with its own
	''' message.
	''' </summary>
	Private Function ValidateLicenceEx(ByVal LicenceKey As String, ByVal ActivationKey As String, ByVal Version As ProductVersion) As LicenceContent
		If CheckKeyEx(LicenceKey, Version) = False Then Throw New Exception("Invalid licence key")
		Dim CT As LicenceContent = ExtractActivationKeyEx(ActivationKey, Version)

		If CT.ExpiryDate < Now Then Throw New Exception("Licence has expired")
		' Accepts only a generation time between one day ahead of now and five days behind; for a
		' key generated on day 10, checks pass from day 9 through day 15.
		If CDate(CT.Generated) < DateAdd("d", -5, Now) Or Now < DateAdd("d", -1, CDate(CT.Generated)) Then Throw New Exception("Licence not checked")
		If GetMACAddressEx() <> CT.MACAddress Then Throw New Exception("Request licence reset")
		Return CT
	End Function

	Private Function ReadDate(ByVal DateString As String) As Date
		' Expects "year-month-day hour:minute:second" separated by one space; without a space
		' DS(1) is out of range and the call throws.
		Dim DS() As String = DateString.Split(" "c)
		Dim DDS() As String = DS(0).Split("-"c)
		Dim TDS() As String = DS(1).Split(":"c)
		Return New Date(Integer.Parse(DDS(0)), Integer.Parse(DDS(1)), Integer.Parse(DDS(2)), Integer.Parse(TDS(0)), Integer.Parse(TDS(1)), Integer.Parse(TDS(2)))
	End Function

	Friend Function ModuleAvailable(ByVal ModuleName As String) As Boolean
		If AvailableModules.Contains(ModuleName) = True Then Return True
		Return False
	End Function

	''' <summary>
	''' Reads the stored MAC from the registry, then enumerates IP-enabled adapters through WMI. A
	''' matching adapter is returned at once; otherwise the last IP-enabled adapter seen is stored
	''' and returned.
	''' </summary>
	Public Shared Function GetMACAddressEx() As String
		Dim TempMAC As String
		With Microsoft.Win32.Registry.LocalMachine
			With .OpenSubKey("SOFTWARE").OpenSubKey("PW New Media", True)
				With .CreateSubKey("GeneralSettings")
					Dim MAC As String = CStr(.GetValue("LicenceMAC", "THEREWASNOTHINGFOUNDYOUIDIOT"))

					Dim MAC_Search As ManagementClass = New ManagementClass("Win32_NetworkAdapterConfiguration")
					Dim Objects As ManagementObjectCollection = MAC_Search.GetInstances

					Dim MAC_Object As ManagementObject

					For Each MAC_Object In Objects
						If MAC_Object("IPEnabled") = True Then
							TempMAC = MAC_Object("MacAddress").ToString
							If TempMAC = MAC Then
								Return TempMAC
							End If
						End If

					Next
					' Saving the last adapter seen makes it the value that later calls match
					' first.
					.SetValue("LicenceMAC", TempMAC)
					Return TempMAC
				End With
			End With
		End With
	End Function

	''' <summary>
	''' A valid key has five dash-separated segments, the first four exactly four characters each;
	''' the fifth must equal a check value derived from the character codes of the first sixteen
	''' characters.
	''' </summary>
	Friend Shared Function CheckKeyEx(ByVal LicenceKey As String, ByVal Version As ProductVersion) As Boolean
		Dim arrSegments() As String
		Dim intChr As Long
		Dim intNbr As Long
		Dim strResult As String
		Dim intSeg As Long
		Dim strKey As String
		strKey = LicenceKey
		arrSegments = Split(strKey, "-")
		If UBound(arrSegments) <> 4 Then
			Return (False)
		End If
		For intSeg = 0 To 3
			If Len(arrSegments(intSeg)) <> 4 Then
				Return (False)
			End If
		Next
		' Starts at 3, then every character code of the four segments is added.
		intNbr = 3
		' Main Body Of Code
		For intChr = 1 To 4
			intNbr = intNbr + Asc(Mid(arrSegments(0), intChr, 1))
			intNbr = intNbr + Asc(Mid(arrSegments(1), intChr, 1))
			intNbr = intNbr + Asc(Mid(arrSegments(2), intChr, 1))
			intNbr = intNbr + Asc(Mid(arrSegments(3), intChr, 1))
		Next
		' The division yields a Double that is rounded back into a Long, e.g. a sum of 1000 gives
		' 142.857, stored as 143.
		intNbr = intNbr / 7
		' Example: intNbr 143 with CRC 1234 gives 176462, hex "2B14E", cut to "2B14". A two-digit
		' result such as "A1" is doubled to "A1A1", and the string comparison is case-sensitive
		' against Hex's uppercase digits.
		strResult = Conversion.Hex(intNbr * Version.CRC)
		If Len(strResult) < 4 Then
			strResult = strResult & strResult
		End If
		If Len(strResult) > 4 Then
			strResult = Left(strResult, 4)
		End If
		If strResult = arrSegments(4) Then
			Return (True)
		End If
		' Same derivation with MASTERKEY_CRC, so a key passes if either multiplier produces its
		' check segment.
		strResult = Conversion.Hex(intNbr * MASTERKEY_CRC)
		If Len(strResult) < 4 Then
			strResult = strResult & strResult
		End If
		If Len(strResult) > 4 Then
			strResult = Left(strResult, 4)
		End If
		If strResult = arrSegments(4) Then
			Return (True)
		End If
		Return (False)
	End Function

	''' <summary>
	''' The key must be at least 388 characters long. The two characters at positions 17 and 18 are
	''' joined with the edition's private key and hashed by MD5_string to form the decryption key.
	''' </summary>
	Private Function ExtractActivationKeyEx(ByVal ActivationKey As String, ByVal Version As ProductVersion) As LicenceContent
		Dim TempKey As String
		If Len(ActivationKey) < 388 Then Throw New Exception("Activation Key Wrong Length!")

		Dim J As String = Mid(ActivationKey, 17, 2)


		Dim TempMD5 As System.Security.Cryptography.MD5CryptoServiceProvider
		Dim Key As String
		Dim Licence As LicenceContent

		TempMD5 = New Security.Cryptography.MD5CryptoServiceProvider
		Key = MD5_string(J & Version.PrivateKey)

		' Drops the last two characters and cuts out the two at positions 17 and 18, leaving the
		' hex text DecryptText expects.
		TempKey = Left(ActivationKey, Len(ActivationKey) - 2)
		TempKey = Left(TempKey, 16) & Right(TempKey, Len(TempKey) - 18)
		TempKey = DecryptText(TempKey, Key)
		' The plaintext must split on "||" into exactly six pieces; the first five become
		' Generated, LicenceKey, MACAddress, ExpiryDate and VersionNumber.
		Dim Pieces() As String = Split(TempKey, "||")
		If UBound(Pieces) <> 5 Then Throw New Exception("Invalid Activation Key")
		Licence.Generated = Pieces(0)
		Licence.LicenceKey = Pieces(1)
		Licence.MACAddress = Pieces(2)
		Licence.ExpiryDate = CDate(Pieces(3))
		Licence.VersionNumber = Pieces(4)
		Return Licence


	End Function

	''' <summary>
	''' Returns the MD5 of the input's ASCII bytes as 32 uppercase hex digits, padding single-digit
	''' bytes, so byte 10 becomes "0A".
	''' </summary>
	Private Function MD5_string(ByVal input As String) As String
		Dim x As Integer
		Dim md5_provider As System.Security.Cryptography.MD5 = New System.Security.Cryptography.MD5CryptoServiceProvider
		Dim byteHash As Byte() = md5_provider.ComputeHash(System.Text.Encoding.ASCII.GetBytes(input))
		Dim result As System.String
		Dim asciiResult As System.String
		For x = 0 To byteHash.GetUpperBound(0)
			If Conversion.Hex(byteHash(x)).Length = 2 Then
				result += Conversion.Hex(byteHash(x))
			Else
				result = result & "0" & Conversion.Hex(byteHash(x))
			End If
			asciiResult = asciiResult & Conversion.Hex(byteHash(x)) & ", "
		Next

		Return result

	End Function

	''' <summary>
	''' Reads Value as pairs of hex digits, one byte each, decrypts them with CRijndael using the
	''' key's UTF-16 bytes, and decodes the result as UTF-16 text; Value must have even length or
	''' the last pair overruns ByteCT.
	''' </summary>
	Public Function DecryptText(ByVal Value As String, ByVal Key As String) As String
		Dim ByteCT() As Byte
		Dim ByteKey() As Byte
		Dim ByteData() As Byte
		Dim L As Long
		Dim X As Long
		Dim CT As CRijndael
		CT = New CRijndael
		If Len(Value) = 0 Or Value Is Nothing Then Return ""
		ByteKey = System.Text.Encoding.Unicode.GetBytes(Key)
		L = Len(Value)
		ReDim ByteCT(CInt(L \ 2 - 1))
		For X = 1 To L Step 2
			ByteCT(CInt(X \ 2)) = CByte("&H" & Mid(Value, CInt(X), 2))
		Next
		ByteData = CT.DecryptData(ByteCT, ByteKey)
		Return System.Text.Encoding.Unicode.GetString(ByteData)

	End Function


End Class

''' <summary>
''' One product edition: its code, display name, check-key multiplier, private key text and enabled
''' module names.
''' </summary>
Friend Class ProductVersion
	Dim _ProductCode As String
	Dim _CRC As Integer
	Dim _PrivateKey As String
	Dim _Name As String
	Dim _Modules() As String

	Friend ReadOnly Property ProductCode() As String
		Get
			Return _ProductCode
		End Get
	End Property

	Friend ReadOnly Property Name() As String
		Get
			Return _Name
		End Get
	End Property

	Friend ReadOnly Property PrivateKey() As String
		Get
			Return _PrivateKey
		End Get
	End Property

	Friend ReadOnly Property CRC() As Integer
		Get
			Return _CRC
		End Get
	End Property

	''' <summary>
	''' Replaces the list's contents with this edition's modules, each mapped to True; a repeated
	''' name would make Add throw.
	''' </summary>
	Friend Sub SetModules(ByVal List As Collections.Specialized.ListDictionary)
		List.Clear()
		Dim M As String
		For Each M In _Modules
			List.Add(M, True)
		Next

	End Sub

	Private Sub New(ByVal CRC() As Integer, ByVal ProductCode As String, ByVal PrivateKey() As Integer, ByVal Name As String, ByVal Modules() As String)
		_ProductCode = ProductCode
		_Name = Name
		' Each of the four digits is reduced by one and weighted by position, so {2,3,4,5} gives
		' 1234.
		_CRC = (CRC(0) - 1) * 1000 + (CRC(1) - 1) * 100 + (CRC(2) - 1) * 10 + (CRC(3) - 1) * 1
		_PrivateKey = ""
		_Modules = Modules
		For X As Integer = 0 To PrivateKey.Length - 1
			' Each value is lowered by Int((X+1)/2), giving shifts of 0, 1, 1, 2, 2 and so on, so
			' {66,66,66} becomes "BAA".
			_PrivateKey &= Chr(PrivateKey(X) - Int((X + 1) / 2))
		Next

	End Sub

	''' <summary>
	''' Adds five editions keyed by product code; Add throws on a code already present, so Versions
	''' must start empty.
	''' </summary>
	Friend Shared Sub LoadVersions(ByVal Versions As Collections.Specialized.ListDictionary)
		Dim V1, V2, V3, V4, V5 As ProductVersion

		V1 = New ProductVersion(New Integer() {6, 5, 10, 10}, "HPPROD1011", New Integer() {}, "Professional Edition", New String() {"main", "defaultdocs", "php", "parent", "support", "tempurl", "space", "space_me", "space_merak", "space_imail", "space_sm", "space_mysql", "space_sql2000", "space_fb", "news", "forward", "space_hmail", "space_md"})
		V2 = New ProductVersion(New Integer() {6, 5, 6, 6}, "HPPROD1012", New Integer() {}, "Standard Edition with Merak", New String() {"main", "defaultdocs", "support", "space", "space_me", "parent", "tempurl", "space_merak", "space_mysql", "space_fb"})
		V3 = New ProductVersion(New Integer() {6, 5, 8, 8}, "HPPROD1014", New Integer() {}, "Standard Edition with IMail", New String() {"main", "defaultdocs", "support", "space", "space_me", "parent", "tempurl", "space_imail", "space_mysql", "space_fb"})
		V4 = New ProductVersion(New Integer() {6, 5, 7, 7}, "HPPROD1013", New Integer() {}, "Standard Edition with SmarterMail", New String() {"main", "defaultdocs", "support", "space", "space_me", "parent", "tempurl", "space_sm", "space_mysql", "space_fb"})
		' The same product code gets one of two definitions with different names and module lists,
		' chosen by the current date.
		If Now <= New Date(2004, 11, 17) Then
			V5 = New ProductVersion(New Integer() {6, 5, 9, 9}, "HPPROD1010", New Integer() {}, "Beta Key (Valid until 17th Nov 2004)", New String() {"main", "defaultdocs", "support", "space", "space_me", "parent", "tempurl", "space_merak", "space_mysql", "space_fb"})

		Else
			V5 = New ProductVersion(New Integer() {6, 5, 9, 9}, "HPPROD1010", New Integer() {}, "Freeware Edition", New String() {"main", "support", "space", "space_me"})


		End If

		Versions.Add(V1.ProductCode, V1)
		Versions.Add(V3.ProductCode, V3)
		Versions.Add(V2.ProductCode, V2)
		Versions.Add(V4.ProductCode, V4)
		Versions.Add(V5.ProductCode, V5)
	End Sub

End Class
