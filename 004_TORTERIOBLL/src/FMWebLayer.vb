Imports System.ComponentModel
Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports TORTERIO.Crypto
Imports TORTERIO.XMLStructure

Imports TORTERIO.BLL.Report
Imports TORTERIO.PlugInLib.Infrastructure
Imports TORTERIO.Qrcode
Imports Secure.Interface

Public Class FMWebLayer

	Public Const DOC_CAT_Dokumentablage As Integer = 4400
	Public Const DOC_WID_Reports As Integer = 1

#Region "Security"


	Shared pnrconv As PNRNameConverter
	Shared standortConv As RaumIDToStandortConverter

#Region "User and Login"


	Public Shared Function IsUserAnonymous(security As SecurityProviderBase) As Boolean
		If security.CurrentUser Is Nothing OrElse security.CurrentUser.User = "%\$AnonymousWeb" Then
			Return True
		End If

		Return False
	End Function
	''' <summary>
	''' Gets the User Data Row from a Login request
	''' EITHER username/password or loginKey has to be given
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="username">username and password full when doing win auth</param>
	''' <param name="password">if doing windows auth leave blank (leave at default)</param>
	''' <param name="loginKey"></param>
	''' <returns></returns>
	Public Shared Function GetUserRowFromLogin(ds As TORTERIODataSource, username As String, isAd As Boolean, Optional password As String = "", Optional loginKey As String = Nothing, Optional isWinLogon As Boolean = False, Optional checkPassword As Boolean = True, Optional loginToken As String = Nothing) As DataRow
		Dim l_DataRow As DataRow = Nothing

		If loginKey = String.Empty AndAlso loginToken = String.Empty Then
			'Normal login
			Dim selectFromTextAuth = "Select * from ixUser where Status = 10 and (@username like [User] Or @username like substring([user],charindex('\',[user]) + 1,len([user]) - charindex('\',[user])))" & vbNewLine

			Dim disableFormsLogin = GetWebConfigBoolean(ds, WebConfig.RKVView_DisableFormsLogin, False)
			Dim disableDevPassCheck = GetWebConfigBoolean(ds, WebConfig.RKVView_DevDisablePasswordCheck, False)

			'if forms login is disabled just return null
			If disableFormsLogin AndAlso Not isWinLogon AndAlso username <> "%\$AnonymousWeb" Then
				'forms login disabled
				Return Nothing
			End If
			Dim dtAuth As DataTable = ds.RunQuery(selectFromTextAuth, ds.GetNewParameter("@username", username))
			If disableDevPassCheck Then
				'password check disabled
				Return dtAuth.Rows(0)
			End If
			If Not dtAuth Is Nothing AndAlso dtAuth.Rows.Count > 0 Then
				If isWinLogon OrElse isAd OrElse Not checkPassword Then
					'login with AD or winLogOn no password neccesary, or pw check disabled
					l_DataRow = dtAuth.Rows(0)
				ElseIf True Then
					Dim pwHash = dtAuth.Rows(0).Item("Password").ToString
					If Not GetWebConfigBoolean(ds, WebConfig.RKVView_HashPasswords) Then
						If password = pwHash Then
							l_DataRow = dtAuth.Rows(0)
						End If
					Else
						If IsHashedPassword(password, pwHash) Then
							l_DataRow = dtAuth.Rows(0)
						End If
					End If
				Else
					Return Nothing 'no user with given password found
				End If
			End If
		Else

			'via key (deeplinking)

			If Not loginKey = String.Empty Then
				l_DataRow = GetUserRowFromKey(ds, loginKey)
			ElseIf Not loginToken = String.Empty Then
				l_DataRow = GetUserRowFromLoginToken(ds, loginToken)
			End If
		End If

		Return l_DataRow
	End Function
	Public Shared Function SetPassword(ds As TORTERIODataSource, userId As Integer, password As String) As Boolean
		Dim rng As RNGCryptoServiceProvider = New RNGCryptoServiceProvider()
		Dim salt As Byte() = New Byte(31) {}
		rng.GetBytes(salt)

		Dim hash = HashPassword(password, Convert.ToBase64String(salt))

		Dim sql = "Update [dbo].[ixUser] Set Password = @hash where Id = @uid"
		Dim uidParam = ds.GetNewParameter("@uid", userId)
		Dim hashParam = ds.GetNewParameter("@hash", hash)
		Return ds.ExcecuteNonQuery(sql, uidParam, hashParam)
	End Function
	Public Shared Function IsHashedPassword(password As String, hash As String) As Boolean
		'check diff formats of hash

		If Not String.IsNullOrWhiteSpace(hash) Then
			If hash.Contains(";") Then
				'new format is [BASE64STRING];[SALT FOR HASHING]
				Dim parts = hash.Split(";"c)
				If parts.Count() = 2 Then
					Dim newhash = HashPassword(password, parts(1))
					Return newhash = hash
				End If
			End If
		End If
		Return False
	End Function

	Public Shared Function HashPassword(password As String, salt As String) As String
		Dim derivedBytes = Crypto.PasswordDeriveBytes.DeriveBytes(128, password, salt)
		Dim derivedHash As String = Convert.ToBase64String(derivedBytes)
		Return derivedHash + ";" + salt
	End Function
	Public Shared Function HashPasswordOld(password As String) As String
		If String.IsNullOrWhiteSpace(password) Then
			Return ""
		Else
			Dim derivedBytes = Crypto.PasswordDeriveBytes.DeriveBytes(48, password, "jsdpvhnemvioqpdf")
			Dim derivedHash As String = Convert.ToBase64String(derivedBytes)
			Return derivedHash
		End If
	End Function
	Public Shared Function GetUserRowFromKey(ds As TORTERIODataSource, loginKey As String) As DataRow
		Dim l_DataRow As DataRow = Nothing
		Dim userID As String = DecryptKey(loginKey)

		If Not loginKey = String.Empty AndAlso Not userID = String.Empty Then
			Dim selectFromTextKey As String = "Select * from ixUser where id = @uid and Status=10"
			Dim p1 As DbParameter = ds.GetNewParameter("@uid", userID)
			Dim dtKey As DataTable = ds.RunQuery(selectFromTextKey, p1)
			If Not dtKey Is Nothing AndAlso dtKey.Rows.Count > 0 Then
				l_DataRow = dtKey.Rows(0)
			End If
		End If

		Return l_DataRow
	End Function
	Public Shared Function GetUserRowFromLoginToken(ds As TORTERIODataSource, loginToken As String) As DataRow
		Dim l_DataRow As DataRow = Nothing
		Try
			Dim input = loginToken
			Dim parsedGuid As Guid
			If Guid.TryParse(input, parsedGuid) Then
				Dim selectFromToken = "Select ix.*,isnull(tok.OneTimeUse,0) OneTimeUse from [dbo].[Web_LoginToken] as tok" & vbNewLine
				selectFromToken += "inner join ixUser as ix on tok.UID = ix.Id" & vbNewLine
				selectFromToken += "WHERE tok.LoginToken = @token and tok.GUELT_BIS > GETDATE()" & vbNewLine
				Dim dt As DataTable = ds.RunQuery(selectFromToken, ds.GetNewParameter("@token", loginToken))
				If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
					l_DataRow = dt.Rows(0)
					If CBool(l_DataRow("OneTimeUse")) Then
						selectFromToken = "update [dbo].[Web_LoginToken]  set GUELT_BIS = GETDATE() WHERE LoginToken = @token and OneTimeUse = 1"
						ds.ExcecuteNonQuery(selectFromToken, ds.GetNewParameter("@token", loginToken))
					End If
				End If
			End If
		Catch ex As Exception
			Call LogHandler.LogError(GetType(FMWebLayer), "Fehler beim Abrufen des Users vom LoginToken", ex)
		End Try
		Return l_DataRow
	End Function

	Public Shared Function GetAnonymousUser(ds As TORTERIODataSource) As WebApiBase.RKVViewWebUser
		Dim l_datarow As DataRow = Nothing
		Try
			Dim selectFromAnon = "select * from ixUser where [User] = @user" & vbNewLine
			Dim dt As DataTable = ds.RunQuery(selectFromAnon, ds.GetNewParameter("@user", "%\$AnonymousWeb"))
			If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
				Return New WebApiBase.RKVViewWebUser(dt.Rows(0))
			Else
				Dim user = New WebApiBase.RKVViewWebUser()
				user.User = "%\$AnonymousWeb"
				user.Name = "Anonym"
				user.ID = -1
				Return user
			End If
		Catch ex As Exception
			Call LogHandler.LogError(GetType(FMWebLayer), "Fehler beim Abrufen des Anonymous Users", ex)
		End Try
		Return Nothing
	End Function

	Public Shared Function DecryptKey(key As String) As String
		If String.IsNullOrWhiteSpace(key) Then
			key = ""
		End If
		Return AESCrypto.DecryptByPassword(key.Trim(" "c).Replace(" ", "+"), "abcdef", "zyxwvu")
	End Function
	Public Shared Function EncryptKey(data As String) As String
		Return AESCrypto.EncryptByPassword(data, "abcdef", "zyxwvu")
	End Function

	Public Shared Function EncryptForUser(ds As TORTERIODataSource, data As String, userId As Integer) As String
		'encrypt key auslesen, wenn keiner existiert erstellen und speichern
		Dim enKey = GetUserEncryptKey(ds, userId)
		Return AESCrypto.EncryptByPassword(data, enKey, "zyxwvu")
	End Function

	Public Shared Function DecryptForUser(ds As TORTERIODataSource, data As String, userId As Integer) As String
		'encrypt key auslesen, wenn keiner existiert erstellen und speichern
		Dim enKey = GetUserEncryptKey(ds, userId)
		Return AESCrypto.DecryptByPassword(data, enKey, "zyxwvu")
	End Function

	Public Shared Function GetUserEncryptKey(ds As TORTERIODataSource, userId As Integer) As String
		Dim pass As String = GetUserConfigProperty(ds, userId, UserSettings.EncryptKey, Nothing)

		If String.IsNullOrWhiteSpace(pass) Then
			pass = NewUserEncryptKey()

			SetUserConfigProperty(ds, userId, UserSettings.EncryptKey, pass)
		End If

		Return pass
	End Function

	Private Shared Function NewUserEncryptKey() As String
		Dim rng As RandomNumberGenerator = RandomNumberGenerator.Create()
		Dim bytes As Byte() = New Byte(64) {}
		rng.GetBytes(bytes)
		Dim userKey As String = Convert.ToBase64String(bytes)
		Return userKey
	End Function

#End Region

#Region "SessionHandling"
	Public Shared Function InsertNewSession(ds As TORTERIODataSource, sessionId As Guid, userId As Integer) As Boolean
		Dim length As Integer = GetWebConfigInteger(ds, WebConfig.RKVView_SessionLength, 1200)

		Dim currentDate = Date.Now
		Dim endDate As Object = Nothing

		If length > -1 Then
			endDate = currentDate.AddSeconds(length)
		End If
		Dim sqlString As String = "INSERT INTO [dbo].[WEB_Sessions] ([SESSION_UID],[USER_ID],[DATE_START],[DATE_END]) VALUES (@sessionId, @userId, @datestart, @dateend)"
		Dim p1 As DbParameter = ds.GetNewParameter("@sessionId", sessionId)
		Dim p2 As DbParameter = ds.GetNewParameter("@userId", userId)
		Dim p3 As DbParameter = ds.GetNewParameter("@datestart", currentDate)
		Dim p4 As DbParameter = ds.GetNewParameter("@dateend", endDate)

		Return ds.ExcecuteNonQuery(sqlString, p1, p2, p3, p4)
	End Function
	Public Shared Function GetActiveSession(ds As TORTERIODataSource, sessionId As Guid) As DataRow
		Dim sqlString As String = "Select * from [dbo].[WEB_Sessions] where [SESSION_UID] = @sessionId and [DATE_END] > @dateend"
		Dim p1 = ds.GetNewParameter("@sessionId", sessionId)
		Dim p2 = ds.GetNewParameter("@dateend", Date.Now)
		Dim dt = ds.RunQuery(sqlString, p1, p2)
		If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
			Dim dr As DataRow = dt.Rows(0)
			Return dr
		Else
			Return Nothing
		End If
	End Function
	Public Shared Function CloseSession(ds As TORTERIODataSource, sessionId As Guid) As Boolean
		Dim currentDate = Date.Now

		Dim sqlString As String = "Select * from [dbo].[WEB_Sessions] where [SESSION_UID] = @sessionId"
		Dim p1 = ds.GetNewParameter("@sessionId", sessionId)
		Dim dt = ds.RunQuery(sqlString, p1)
		If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
			Dim dr As DataRow = dt.Rows(0)
			Dim enddate = dr("DATE_END")
			If IsDBNull(enddate) OrElse IsNothing(enddate) OrElse currentDate < enddate Then
				'session recht gefunden und noch nicht abgelaufen
				sqlString = "UPDATE [dbo].[WEB_Sessions] SET [DATE_END] = @dateend where [SESSION_UID] = @sessionId"
				Dim parameterSession As DbParameter = ds.GetNewParameter("@dateend", currentDate)
				Dim parameterID As DbParameter = ds.GetNewParameter("@sessionId", sessionId)
				Return ds.ExcecuteNonQuery(sqlString, parameterSession, parameterID)
			End If
		End If

		Return False
	End Function
	Public Shared Function GetUserFromSession(ds As TORTERIODataSource, sessionId As Guid) As WebApiBase.RKVViewWebUser
		Dim row = GetActiveSession(ds, sessionId)
		If Not row Is Nothing Then
			Return GetUserFromId(ds, row("USER_ID"))
		Else
			Return Nothing
		End If

	End Function

	Public Shared Function ExtendSession(ds As TORTERIODataSource, sessionId As Guid) As Boolean
		Dim currentDate = Date.Now
		Dim length As Integer = GetWebConfigInteger(ds, WebConfig.RKVView_SessionLength, 1200)
		Dim sqlString As String = "Select * from [dbo].[WEB_Sessions] where [SESSION_UID] = @sessionId"
		Dim p1 = ds.GetNewParameter("@sessionId", sessionId)
		Dim dt = ds.RunQuery(sqlString, p1)
		If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
			Dim dr As DataRow = dt.Rows(0)
			Dim enddate = dr("DATE_END")
			If Not IsDBNull(enddate) AndAlso Not IsNothing(enddate) AndAlso currentDate < enddate Then
				'session recht gefunden und noch nicht abgelaufen
				sqlString = "UPDATE [dbo].[WEB_Sessions] SET [DATE_END] = @dateend where [SESSION_UID] = @sessionId"
				Dim parameterSession As DbParameter = ds.GetNewParameter("@dateend", Date.Now.AddSeconds(length))
				Dim parameterID As DbParameter = ds.GetNewParameter("@sessionId", sessionId)
				Return ds.ExcecuteNonQuery(sqlString, parameterSession, parameterID)
			End If
		End If

	End Function
#End Region

#End Region

#Region "Others"
	Private Shared m_configOverrides As Dictionary(Of String, String) = Nothing
#Region "WebConfig"

	Public Shared Function GetUserFromId(ds As TORTERIODataSource, userId As Integer) As WebApiBase.RKVViewWebUser
		Dim sqlString As String = "Select * from [dbo].[ixUser] where Id = @userId"
		Dim p1 As DbParameter = ds.GetNewParameter("@userId", userId)
		Dim dt As DataTable = ds.RunQuery(sqlString, p1)
		If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
			Return New WebApiBase.RKVViewWebUser(dt.Rows(0))
		Else
			Return Nothing
		End If
	End Function
#End Region

	Public Shared Function PrepareDataTable(dt As DataTable) As DataTable
		If dt Is Nothing Then Return Nothing
		For Each col As DataColumn In dt.Columns
			col.ColumnName = col.ColumnName.ToLower()
		Next
		Return dt
	End Function
	Public Shared Function PrepareXElement(xel As XElement) As XElement
		If xel Is Nothing Then Return Nothing
		xel.Name = xel.Name.ToString().ToLower()
		For Each xchild In xel.Elements()
			xchild.Name = xchild.Name.ToString().ToLower()
		Next
		Return xel
	End Function
	Public Shared Function PrepareDataRow(dr As DataRow) As Dictionary(Of String, Object)
		Return PrepareDataRow(dr, Nothing)
	End Function
	Public Shared Function PrepareDataRow(dr As DataRow, excludeColumns As List(Of String)) As Dictionary(Of String, Object)
		If dr Is Nothing Then Return Nothing

		Dim ret = New Generic.Dictionary(Of String, Object)()
		For Each col As DataColumn In dr.Table.Columns
			If excludeColumns Is Nothing OrElse Not excludeColumns.Contains(col.ColumnName) Then
				Dim val As Object = dr(col)
				ret.Add(col.ColumnName.ToLower(), val)
			End If
		Next
		Return ret
	End Function

	Public Shared Function PrepareSecPol(secPol As ISecurityPolicy) As Dictionary(Of String, Object)
		Dim ret = New Dictionary(Of String, Object)()
		ret.Add("providedname", secPol.ProvidedName)
		ret.Add("grouplevel", secPol.GroupLevel)
		ret.Add("allowread", secPol.AllowRead)
		ret.Add("allowwrite", secPol.AllowWrite)
		Return ret
	End Function
	Public Shared Function EmptySecPol() As Dictionary(Of String, Object)
		Dim ret = New Dictionary(Of String, Object)()
		ret.Add("providedname", "")
		ret.Add("grouplevel", 9999)
		ret.Add("allowread", False)
		ret.Add("allowwrite", False)
		Return ret
	End Function

	Public Shared Function ChangePassword(ds As TORTERIODataSource, userId As Integer, newPassword As String) As Boolean
		If Not String.IsNullOrWhiteSpace(newPassword) Then
			Dim newPass As String = newPassword

			If GetWebConfigBoolean(ds, WebConfig.RKVView_HashPasswords, False) Then
				'create salt
				Dim buffer = New Byte(15) {}
				Using RNG As New RNGCryptoServiceProvider()
					RNG.GetBytes(buffer)
				End Using
				newPass = FMWebLayer.HashPassword(newPassword, Convert.ToBase64String(buffer))
			End If
			UpdatePassword(ds, userId, newPass)

			Dim newExpireDate As DateTime? = Nothing

			If FMWebLayer.GetWebConfigBoolean(ds, WebConfig.RKVView_DoesPasswordExpire) Then
				'wenn aktiviert pw expire date berechnen

				Dim passwordExpireDays As Integer = FMWebLayer.GetWebConfigInteger(ds, WebConfig.RKVView_PasswordExpireDays)
				If passwordExpireDays > 0 Then
					newExpireDate = DateTime.Now.AddDays(passwordExpireDays)
				End If
			End If
			'pw expire date in datenbank setzen
			UpdatePasswordExpireDate(ds, userId, newExpireDate)

			Return True
		Else
			Return False
		End If
	End Function

	Private Shared Sub UpdatePassword(ds As TORTERIODataSource, UserId As Integer, Password As String)
		Dim updateString As String = "Update [dbo].[ixUser]" & vbNewLine
		updateString += "SET [Password] = @password " & vbNewLine
		updateString += "WHERE Id= @userId"
		Dim passPara As DbParameter = ds.GetNewParameter("@password", Password)
		Dim userPara As DbParameter = ds.GetNewParameter("@userId", UserId)
		ds.ExcecuteNonQuery(updateString, passPara, userPara)
	End Sub

	Private Shared Sub UpdatePasswordExpireDate(ds As TORTERIODataSource, UserId As Integer, PasswordExpireDate As DateTime?)
		Dim updateString As String = "Update [dbo].[ixUser]" & vbNewLine
		updateString += "SET [PasswordExpireDate] = @PasswordExpireDate " & vbNewLine
		updateString += "WHERE Id= @userId"
		Dim passPara As DbParameter = ds.GetNewParameter("@PasswordExpireDate", If(PasswordExpireDate.HasValue, CObj(PasswordExpireDate.Value), DBNull.Value))
		Dim userPara As DbParameter = ds.GetNewParameter("@userId", UserId)
		ds.ExcecuteNonQuery(updateString, passPara, userPara)
	End Sub
	''' <summary>
	''' Gets a WebConfig as Integer
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="key"></param>
	''' <param name="defaultValue"></param>
	''' <returns></returns>
	Public Shared Function GetWebConfigInteger(ds As TORTERIODataSource, key As String, Optional defaultValue As Integer = -1) As Integer
		Dim prop As String = GetWebConfigProperty(ds, key, defaultValue)
		Dim result As Integer = defaultValue
		If Integer.TryParse(prop, result) Then
			Return result
		End If
		Return defaultValue
	End Function
	''' <summary>
	''' Gets a WebConfig as Boolean
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="key"></param>
	''' <param name="defaultValue"></param>
	''' <returns></returns>
	Public Shared Function GetWebConfigBoolean(ds As TORTERIODataSource, key As String, Optional defaultValue As Boolean = False) As Boolean
		Dim prop As String = GetWebConfigProperty(ds, key, defaultValue)
		Dim result As Boolean = defaultValue
		If Boolean.TryParse(prop, result) Then
			Return result
		End If
		Return defaultValue
	End Function

	Public Shared Function GetWebConfigProperty(ds As TORTERIODataSource, key As String, Optional defaultValue As String = Nothing) As String
		If Not m_configOverrides Is Nothing AndAlso m_configOverrides.ContainsKey(key) Then
			Dim ret = m_configOverrides(key)
			If Not String.IsNullOrWhiteSpace(ret) Then
				Return ret
			End If
		End If

		If Not ds Is Nothing Then
			Dim sql As String = "select * from WebConfig where NAME = @key" & vbNewLine
			Dim prkey As DbParameter = ds.GetNewParameter("@key", key)
			Dim dt As DataTable = ds.RunQuery(sql, prkey)
			If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
				If Not IsDBNull(dt.Rows(0)("VALUE")) AndAlso dt.Rows(0)("VALUE") IsNot Nothing Then
					Return dt.Rows(0)("VALUE")
				End If
			End If
		End If
		Return defaultValue
	End Function
	''' <summary>
	''' Stellt die Overrides die für die ConfigProperty abgefragt werden zuerst zur Verfügung
	''' </summary>
	''' <param name="confOverrides"></param>
	Public Shared Sub SetWebConfigOverrides(confOverrides As Dictionary(Of String, String))
		m_configOverrides = confOverrides
	End Sub

	Public Shared Sub LegacyValueCorrection(ds As TORTERIODataSource)
		Dim val = GetWebConfigProperty(ds, "Brandschutz_AuthAgainstAD", Nothing)
		Dim val2 = GetWebConfigProperty(ds, WebConfig.RKVView_AuthAgainstAD, Nothing)
		If val IsNot Nothing AndAlso val2 Is Nothing Then
			Dim sql = "INSERT INTO [dbo].[WebConfig] ([NAME],[VALUE])VALUES(@key,@val)"

			Dim p1 As DbParameter = ds.GetNewParameter("@key", WebConfig.RKVView_AuthAgainstAD)
			Dim p2 As DbParameter = ds.GetNewParameter("@val", val)
			ds.ExcecuteNonQuery(sql, p1, p2)
		End If

	End Sub
	<WebApiBase.WebFunction("web", requestType:=WebApiBase.WebFunction.RequestTypes.GET)>
	Public Shared Function GetWebConfigCompressImageQuality(ds As TORTERIODataSource) As Integer
		Dim val As Integer = GetWebConfigInteger(ds, WebConfig.Web_KompressImagesQuality, 100)
		Return val
	End Function
	Public Shared Function GetUserConfigProperty(ds As TORTERIODataSource, userId As Integer, key As String, Optional defaultValue As String = Nothing) As String


		Dim sql As String = "select * from Web_UserConfig where UserId = @userId and NAME = @key" & vbNewLine
		Dim listOfParams = New List(Of DbParameter)()
		listOfParams.Add(ds.GetNewParameter("@key", key))
		listOfParams.Add(ds.GetNewParameter("@userId", userId))
		Dim dt As DataTable = ds.RunQuery(sql, listOfParams.ToArray())
		If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
			If Not IsDBNull(dt.Rows(0)("VALUE")) AndAlso dt.Rows(0)("VALUE") IsNot Nothing Then
				Return dt.Rows(0)("VALUE")
			End If
		End If

		Return defaultValue
	End Function
	Public Shared Function GetUserConfigBoolean(ds As TORTERIODataSource, userId As Integer, key As String, Optional defaultValue As Boolean = False) As Boolean
		Dim prop As String = GetUserConfigProperty(ds, userId, key, defaultValue)
		Dim result As Boolean = defaultValue
		If Boolean.TryParse(prop, result) Then
			Return result
		End If
		Return defaultValue
	End Function
	Public Shared Function SetUserConfigProperty(ds As TORTERIODataSource, userId As Integer, key As String, value As String) As Boolean
		Dim autoId As Integer = -1
		Dim sql As String = "select * from Web_UserConfig where UserId = @userId and NAME = @key" & vbNewLine
		Dim dt As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@key", key), ds.GetNewParameter("@userId", userId))
		If dt?.Rows?.Count > 0 Then
			autoId = CInt(dt.Rows(0)("AutoId"))
		End If

		Dim iuMgr = New InsertUpateManager(ds, "Web_UserConfig")
		iuMgr.AddDataParameter("VALUE", value)

		If autoId > -1 Then
			iuMgr.AddWhereParameter("AutoId", autoId)
			Return iuMgr.PerformUpdate
		Else
			iuMgr.AddDataParameter("UserId", userId)
			iuMgr.AddDataParameter("NAME", key)
			Return iuMgr.PerformInsert
		End If

	End Function

	<WebApiBase.WebFunction("web", requestType:=WebApiBase.WebFunction.RequestTypes.POST)>
	Public Shared Function SetUserLanguage(ds As TORTERIODataSource, user As WebApiBase.RKVViewWebUser, language As String) As Boolean
		Return SetUserConfigProperty(ds, user.ID, UserSettings.Language, language)
	End Function
	<WebApiBase.WebFunction("web", requestType:=WebApiBase.WebFunction.RequestTypes.POST)>
	Public Shared Function SetUserTheme(ds As TORTERIODataSource, user As WebApiBase.RKVViewWebUser, theme As String) As Boolean
		Return SetUserConfigProperty(ds, user.ID, UserSettings.Theme, theme)
	End Function
#Region "Localization"

	Public Shared Function GetAllLocalizations(ds As TORTERIODataSource, language As String, customer As String) As DataTable
		'sprache

		Dim sqlString As String = "select * from [dbo].[LocalizationResources]" & vbNewLine
		sqlString += "where ResourceLanguage = @custlang or (ResourceLanguage = @lang and ResourceKey not in (" & vbNewLine
		sqlString += vbTab & "select ResourceKey from [dbo].[LocalizationResources] where ResourceLanguage = @custlang" & vbNewLine
		sqlString += "))" & vbNewLine


		Dim p1 As DbParameter = ds.GetNewParameter("@lang", language)
		Dim p2 As DbParameter = ds.GetNewParameter("@custlang", language + "_" + customer)

		Dim dt As DataTable = ds.RunQuery(sqlString, p1, p2)
		Return dt
	End Function

	Public Shared Function TranslateTextToGerman(ds As TORTERIODataSource, key As String) As Object 'nur für legacy kompatibilität
		Dim customer = GetWebConfigProperty(ds, WebConfig.RKVView_CompanyShortName, "")
		Return GetLocalization(ds, key, "de-AT", customer)
	End Function

	Public Shared Function GetLocalization(ds As TORTERIODataSource, key As String, language As String, customer As String) As String
		'sprache

		Dim sqlString As String = "select * from [dbo].[LocalizationResources]" & vbNewLine
		sqlString += "where ResourceKey = @rkey AND (ResourceLanguage = @custlang or (ResourceLanguage = @lang and ResourceKey not in (" & vbNewLine
		sqlString += vbTab & "select ResourceKey from [dbo].[LocalizationResources] where ResourceLanguage = @custlang" & vbNewLine
		sqlString += ")))" & vbNewLine


		Dim p1 As DbParameter = ds.GetNewParameter("@lang", language)
		Dim p2 As DbParameter = ds.GetNewParameter("@rkey", key)
		Dim p3 As DbParameter = ds.GetNewParameter("@custlang", language + "_" + customer)

		Dim dt As DataTable = ds.RunQuery(sqlString, p1, p2, p3)
		If dt?.Rows?.Count > 0 AndAlso dt?.Columns?.Contains("ResourceValue") Then
			Dim ret = dt.Rows(0)("ResourceValue")
			Return ret
		Else
			Return key 'default wenn nix gefunden oder fehler
		End If
	End Function

	Public Shared Function GetLocalizationsStartingWith(ds As TORTERIODataSource, keyStart As String, language As String, customer As String) As DataTable
		Dim sqlString As String = "select * from [dbo].[LocalizationResources]
			where ResourceKey like @keyStart + '%' AND (ResourceLanguage = @custlang or (ResourceLanguage = @lang and ResourceKey not in (
				select ResourceKey from [dbo].[LocalizationResources] where ResourceLanguage = @custlang
			)))" & vbNewLine

		Dim p1 As DbParameter = ds.GetNewParameter("@lang", language)
		Dim p1b As DbParameter = ds.GetNewParameter("@keyStart", keyStart)
		Dim p2 As DbParameter = ds.GetNewParameter("@custlang", language + "_" + customer)

		Dim dt As DataTable = ds.RunQuery(sqlString, p1, p1b, p2)

		Return dt
	End Function
#End Region


#End Region

#Region "BackendHandling"


#Region "Masks"


	Public Shared Function GetMaskForAuftragsBereich(ds As TORTERIODataSource, bereich As Integer) As DataRow
		Dim sqlString As String = "select mask.* from T_WEB_MASK as mask" & vbNewLine
		sqlString += "inner join ATV_Edit as edit on edit.WebMask = mask.MASK_ID" & vbNewLine
		sqlString += "inner join ATV_Bereich as ber on edit.ID = ber.EditID and ber.ID = @bereich" & vbNewLine
		Dim p1 As DbParameter = ds.GetNewParameter("@bereich", bereich)

		Dim dt As DataTable = ds.RunQuery(sqlString, p1)
		If dt?.Rows?.Count > 0 Then
			Return dt.Rows(0)
		Else
			Return Nothing
		End If

	End Function
	Public Shared Function GetMaskForAuftrag(ds As TORTERIODataSource, auftragsId As Integer) As DataRow

		Dim sqlStringParent As String = "select GrandParentId from Q_Auftrag_Childs where id = @id "
		Dim p As DbParameter = ds.GetNewParameter("@id", auftragsId)
		Dim idRes = ds.GetValue(sqlStringParent, p)
		If Not IsDBNull(idRes) Then
			auftragsId = CType(idRes, Integer)
		End If

		Dim sqlString As String = "select mask.* from ATV_Auftrag atv" & vbNewLine
		sqlString += "inner join ATV_Bereich as ber on atv.Bereich = ber.ID" & vbNewLine
		sqlString += "inner join ATV_Edit as edit on edit.ID = ISNULL(atv.EditID, ber.EditID)" & vbNewLine
		sqlString += "inner join T_WEB_MASK As mask On edit.WebMask = mask.MASK_ID" & vbNewLine
		sqlString += "where atv.ID = @auftragsId" & vbNewLine
		Dim p1 As DbParameter = ds.GetNewParameter("@auftragsId", auftragsId)
		Dim dt As DataTable = ds.RunQuery(sqlString, p1)
		If dt?.Rows?.Count > 0 Then
			Return dt.Rows(0)
		Else
			Return Nothing
		End If
	End Function
	Public Shared Function GetMaskGroupParameters(ds As TORTERIODataSource, mask As String) As Dictionary(Of String, Dictionary(Of String, String))
		Dim retDic As New Dictionary(Of String, Dictionary(Of String, String))
		Dim grpSQLString As String = "Select distinct SUBSTRING(CTRL_GROUP, 1, 3) as groupnum from T_WEB_MASK_CONTROLS where MASK_ID = @mask order by groupnum asc"
		Dim pMask As DbParameter = ds.GetNewParameter("@mask", mask)
		Dim dt As DataTable = ds.RunQuery(grpSQLString, pMask)
		If dt?.Rows?.Count > 0 Then
			Dim groupNums As New List(Of String)
			For Each dr In dt.Rows
				groupNums.Add(dr("groupnum").ToString())
			Next
			Dim listParams As New List(Of DbParameter)
			listParams.Add(ds.GetNewParameter("@mask", mask))
			Dim sqlString As String = "select * from T_WEB_MASK_CONTROLPARAMS where MASK_ID = @mask AND CTRL_NAME in (" & BuildParamListSQL(ds, listParams, groupNums, "grp") & ")"
			Dim paramDt As DataTable = ds.RunQuery(sqlString, listParams.ToArray())
			If paramDt?.Rows?.Count > 0 Then
				For Each dr In paramDt.Rows
					Dim grpId = dr("CTRL_NAME").ToString()
					If Not retDic.ContainsKey(grpId) Then
						retDic.Add(grpId, New Dictionary(Of String, String))
					End If
					Dim key = dr("Key").ToString()
					Dim val = dr("Value").ToString()
					If Not retDic(grpId).ContainsKey(key) Then
						retDic(grpId).Add(key, val)
					End If
				Next
			End If

		End If

		Return retDic

	End Function
	Public Shared Function GetMaskForTicketType(ds As TORTERIODataSource, type As Guid) As DataRow
		Dim maskid As String = FMTicketLayer.TicketSettings.GetString(ds, type, "Ticket_Web_Mask", "")
		If Not String.IsNullOrWhiteSpace(maskid) Then
			Dim sqlString As String = "select * from T_WEB_MASK where MASK_ID = @mask" & vbNewLine

			Dim p1 As DbParameter = ds.GetNewParameter("@mask", maskid)

			Dim dt As DataTable = ds.RunQuery(sqlString, p1)
			If dt?.Rows?.Count > 0 Then
				Return dt.Rows(0)
			End If
		End If
		Return Nothing
	End Function
	Public Shared Function GetMaskControls(ds As TORTERIODataSource, mask As String) As DataTable
		Dim sqlString As String = "select * from T_WEB_MASK_CONTROLS where MASK_ID = @mask order by CTRL_GROUP asc, CTRL_SORT asc" & vbNewLine

		Dim p1 As DbParameter = ds.GetNewParameter("@mask", mask)

		Dim dt As DataTable = ds.RunQuery(sqlString, p1)

		Dim paramSql As String = "select * from T_WEB_MASK_CONTROLPARAMS where MASK_ID = @mask" & vbNewLine

		Dim pParams As DbParameter = ds.GetNewParameter("@mask", mask)

		Dim dtParams As DataTable = ds.RunQuery(paramSql, pParams)

		If Not dt Is Nothing Then
			dt.Columns.Add("params", GetType(Dictionary(Of String, String)))
			For Each dr In dt.Rows
				Dim retDic As New Dictionary(Of String, String)
				If dtParams?.Rows?.Count > 0 Then
					For Each drp In dtParams.Rows
						If drp("CTRL_NAME") = dr("CTRL_NAME") Then
							If Not retDic.ContainsKey(drp("Key")) Then
								retDic.Add(drp("Key"), drp("Value"))
							End If
						End If
					Next
				End If
				dr("params") = retDic
			Next
		End If

		Return dt
	End Function
	Public Shared Function GetMaskParams(ds As TORTERIODataSource, mask As String) As DataTable
		Dim paramSql As String = "select * from T_WEB_MASK_CONTROLPARAMS where MASK_ID = @mask AND CTRL_NAME = ''" & vbNewLine

		Dim pParams As DbParameter = ds.GetNewParameter("@mask", mask)

		Return ds.RunQuery(paramSql, pParams)
	End Function

#End Region

#Region "Personen Related"

	<WebApiBase.WebFunction("web")>
	Public Shared Function GetNameForPNR(ds As TORTERIODataSource, pnr As String) As String
		If pnrconv Is Nothing Then
			pnrconv = New PNRNameConverter(ds)
		End If
		Return pnrconv.Convert(pnr, Nothing, Nothing, Nothing)
	End Function
	<WebApiBase.WebFunction("web")>
	Public Shared Function GetStandortForRaumID(ds As TORTERIODataSource, rkvId As String) As String
		If standortConv Is Nothing Then
			standortConv = New RaumIDToStandortConverter(ds)
		End If
		Return standortConv.Convert(rkvId, Nothing, Nothing, Nothing)
	End Function
	<WebApiBase.WebFunction("web")>
	Public Shared Function GetNameList(ds As TORTERIODataSource) As DataTable
		Dim sqlString As String = "select PNR,ltrim(rtrim(IDENT)) as IDENT FROM T_FMS_Person where ISNULL(LEN(AUSDAT),0) <= 0 and ISNULL(LEN(PENSDT),0) <= 0 and PersType in (10,10005,10010,11000,11500)"
		Dim dt As DataTable = ds.RunQuery(sqlString)
		Return dt
	End Function
	<WebApiBase.WebFunction("web")>
	Public Shared Function GetFirmenNameList(ds As TORTERIODataSource) As DataTable
		Dim sqlString As String = "Select AutoId, Firma FROM T_FIRMENVERWALTUNG"
		Dim dt As DataTable = ds.RunQuery(sqlString)
		Return dt
	End Function

	<WebApiBase.WebFunction("web")>
	Public Shared Function GetDienstelleFromPNR(ds As TORTERIODataSource, pnr As String) As String
		Dim sqlString As String = "select DSTNRK from T_FMS_Person where PNR = right('0000000' + @pnr,7)"
		Dim p As DbParameter = ds.GetNewParameter("@pnr", pnr)

		Dim dt As DataTable = ds.RunQuery(sqlString, p)
		If dt?.Rows?.Count > 0 Then
			Return dt.Rows(0)("DSTNRK")
		Else
			Return Nothing
		End If
	End Function

	<WebApiBase.WebFunction("web")>
	Public Shared Function GetBelegungRKVIDFromPNR(ds As TORTERIODataSource, pnr As String) As String
		Dim sqlString As String = "select raum.RKV_ID from T_FM_BELEGPERS as bel
			INNER JOIN T_FM_VERSION AS vers ON bel.VERSION_ID=vers.ID
			left join T_FM_BELEGPERS_RAUM as raum on raum.RAUMNR=bel.RAUMNR and raum.VERSION_ID = bel.VERSION_ID
			where vers.Bestand <> 0 and bel.PNR=right('0000000'+ @pnr,7) and raum.rkv_id is not null 
			order by bel.RKV_ID"
		Dim p As DbParameter = ds.GetNewParameter("@pnr", pnr)

		Dim dt As DataTable = ds.RunQuery(sqlString, p)
		If dt?.Rows?.Count > 0 Then
			Return dt.Rows(0)("RKV_ID").ToString()
		Else
			Return Nothing
		End If
	End Function

	<WebApiBase.WebFunction("web")>
	Public Shared Function GetBelegungRaumNrFromPNR(ds As TORTERIODataSource, pnr As String) As String
		Dim sqlString As String = "select ISNULL(qraum.TUERSNR,'') as RAUMNR from T_FM_BELEGPERS as bel
			INNER JOIN T_FM_VERSION AS vers ON bel.VERSION_ID=vers.ID
			left join T_FM_BELEGPERS_RAUM as raum on raum.RAUMNR=bel.RAUMNR and raum.VERSION_ID = bel.VERSION_ID
			left join QRR_RAUM as qraum on qraum.RKV_ID = raum.RKV_ID
			where vers.Bestand <> 0 and bel.apfrei=0 and bel.raumnr > 0 and bel.PNR=right('0000000'+ @pnr,7)
			order by bel.DVERNR, bel.RKV_ID"
		Dim p As DbParameter = ds.GetNewParameter("@pnr", pnr.TrimEnd(";"c))

		Dim dt As DataTable = ds.RunQuery(sqlString, p)
		If dt?.Rows?.Count > 0 Then
			Return dt.Rows(0)("RAUMNR").ToString()
		Else
			Return Nothing
		End If
	End Function

	<WebApiBase.WebFunction("web")>
	Public Shared Function GetTelNrInfoFromPNR(ds As TORTERIODataSource, pnr As String) As String
		Dim sqlString As String = "select ISNULL(HauptNrBez,'') + ' / ' + ISNULL(Klappe,'') as Nummer from T_telvz_vwMitarbeiterErw where Right('0000000' + convert(varchar,id),7)=right('0000000'+ @pnr,7)"
		Dim p As DbParameter = ds.GetNewParameter("@pnr", pnr.TrimEnd(";"c))

		Dim dt As DataTable = ds.RunQuery(sqlString, p)
		If dt?.Rows?.Count > 0 Then
			Return dt.Rows(0)("Nummer").ToString()
		Else
			Return Nothing
		End If
	End Function
#End Region

#Region "RaumHandling"

	<WebApiBase.WebFunction("web", securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
	Public Shared Function GetLiegenschaften(ds As TORTERIODataSource, security As SecurityProviderBase, providedName As String, Optional excludedLiegs As List(Of String) = Nothing) As DataTable
		Dim result As DataTable = FMLiegenschaftsLayer.GetAlleLiegenschaften(ds, "Wirtschaftskoerper")
		'Delete Liegenschaften requeriment
		Dim deleteLiegs As String = FMTicketLayer.GetSettingsConfigValue(ds, "Ticketing_LiegenschaftenAusblenden")
		If deleteLiegs IsNot Nothing AndAlso providedName = "Ticketing" Then
			Dim split() As String = deleteLiegs.Split(";"c)
			For Each liegenschaft In split
				Dim foundRow As DataRow = result.Select("LIEGID = '" & liegenschaft & "'").FirstOrDefault()
				If foundRow IsNot Nothing Then
					result.Rows.Remove(foundRow)
				End If
			Next
		End If
		If result?.Rows?.Count > 0 AndAlso excludedLiegs?.Count > 0 Then
			Dim toDeleteRows As New List(Of DataRow)
			For Each dr As DataRow In result.Rows
				If excludedLiegs.Contains(dr("LIEGID").ToString()) Then
					toDeleteRows.Add(dr)
				End If
			Next
			For Each dr In toDeleteRows
				result.Rows.Remove(dr)
			Next
		End If
		result.AcceptChanges()
		Return FilterForRechte(result, security, providedName, "LIEGID")
	End Function

	<WebApiBase.WebFunction("web", securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
	Public Shared Function GetLiegenschaftenByObjektType(ds As TORTERIODataSource, security As SecurityProviderBase, Objekttyp As String, providedName As String, Optional excludedLiegs As List(Of String) = Nothing) As DataTable
		Dim result As DataTable = FMLiegenschaftsLayer.GetAlleLiegenschaftenByObjekttyp(ds, Objekttyp)
		'Delete Liegenschaften requeriment
		Dim deleteLiegs As String = FMTicketLayer.GetSettingsConfigValue(ds, "Ticketing_LiegenschaftenAusblenden")
		If deleteLiegs IsNot Nothing AndAlso providedName = "Ticketing" Then
			Dim split() As String = deleteLiegs.Split(";"c)
			For Each liegenschaft In split
				Dim foundRow As DataRow = result.Select("LIEGID = '" & liegenschaft & "'").FirstOrDefault()
				If foundRow IsNot Nothing Then
					result.Rows.Remove(foundRow)
				End If
			Next
		End If
		If result?.Rows?.Count > 0 AndAlso excludedLiegs?.Count > 0 Then
			Dim toDeleteRows As New List(Of DataRow)
			For Each dr As DataRow In result.Rows
				If excludedLiegs.Contains(dr("LIEGID").ToString()) Then
					toDeleteRows.Add(dr)
				End If
			Next
			For Each dr In toDeleteRows
				result.Rows.Remove(dr)
			Next
		End If
		result.AcceptChanges()
		Return FilterForRechte(result, security, providedName, "LIEGID")
	End Function
	<WebApiBase.WebFunction("web", securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
	Public Shared Function GetObjektType(ds As TORTERIODataSource, security As SecurityProviderBase, providedName As String, Optional excludedLiegs As List(Of String) = Nothing) As DataTable
		Dim result As DataTable = FMLiegenschaftsLayer.GetObjekttypenDistinct(ds)
		Return result
	End Function
	<WebApiBase.WebFunction("web", securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
	Public Shared Function GetGebaude(ds As TORTERIODataSource, security As SecurityProviderBase, providedName As String, Optional excludedLiegs As List(Of String) = Nothing) As DataTable
		Dim result As DataTable = FMLiegenschaftsLayer.GetAlleGebaude(ds, "Wirtschaftskoerper")
		'Delete Liegenschaften requeriment
		Dim deleteLiegs As String = FMTicketLayer.GetSettingsConfigValue(ds, "Ticketing_LiegenschaftenAusblenden")
		If deleteLiegs IsNot Nothing AndAlso providedName = "Ticketing" Then
			Dim split() As String = deleteLiegs.Split(";"c)
			For Each liegenschaft In split
				Dim foundRow As DataRow = result.Select("LIEGID = '" & liegenschaft & "'").FirstOrDefault()
				If foundRow IsNot Nothing Then
					result.Rows.Remove(foundRow)
				End If
			Next
		End If
		If result?.Rows?.Count > 0 AndAlso excludedLiegs?.Count > 0 Then
			Dim toDeleteRows As New List(Of DataRow)
			For Each dr As DataRow In result.Rows
				If excludedLiegs.Contains(dr("LIEGID").ToString()) Then
					toDeleteRows.Add(dr)
				End If
			Next
			For Each dr In toDeleteRows
				result.Rows.Remove(dr)
			Next
		End If
		result.AcceptChanges()
		Return FilterForRechte(result, security, providedName, "LIEGID")
	End Function

	<WebApiBase.WebFunction("web", securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
	Public Shared Function GetObjekte(ds As TORTERIODataSource, security As SecurityProviderBase, liegId As String, providedName As String, ShowAbandonedBuildings As Boolean) As DataTable
		Dim objects As DataTable = FMObjektLayer.GetAlleObjekteZuEinerLiegenschaftIncludeGesamt(ds, liegId, providedName, ShowAbandonedBuildings)
		Return FilterForRechte(objects, security, providedName, "rkvid")
	End Function
	<WebApiBase.WebFunction("web", securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
	Public Shared Function GetRaeume(ds As TORTERIODataSource, security As SecurityProviderBase, objId As String, providedName As String) As DataTable
		Dim sqlObjId = objId.Trim()
		Dim listParams As List(Of DbParameter) = New List(Of DbParameter)()
		Dim raumSql = vbCrLf +
			 "			select distinct raum.RKV_ID, case when raum.TUERSNR<>'' " + vbCrLf +
			 "			then raum.TUERSNR else case when raum.RAUMBUCHNUMMER<>'' then raum.RAUMBUCHNUMMER " + vbCrLf +
			 "			else raum.RKV_ID end end + ' - ' + raum.NUTZUNG as RAUM, LEFT(raum.RKV_ID,10) as RKV_OBJID
			from QRR_RAUM as raum 
			--where (LEN(raum.RKV_ID) > 14 and (LEFT(raum.RKV_ID,14) = @objId))
			--or (LEN(raum.RKV_ID) > 10 and (LEFT(raum.RKV_ID,10) = @objId)
			--or (LEFT(raum.RKV_ID,6) = @objId)) or @objid is null
			where @objid is null or raum.rkv_id like @objid + '-%'
			order by raum
		"
		If (sqlObjId.EndsWith("-000")) Then
			If sqlObjId.Length = 10 Then
				sqlObjId = sqlObjId.Substring(0, 6)
			ElseIf sqlObjId.Length = 14 Then
				sqlObjId = sqlObjId.Substring(0, 10)
			End If
		End If
		listParams.Add(ds.GetNewParameter("@objId", If(sqlObjId <> String.Empty, CObj(sqlObjId), DBNull.Value)))
		Dim dt = ds.RunQuery(raumSql, listParams.ToArray())

		Return FilterForRechte(dt, security, providedName, "RKV_OBJID")
	End Function

	<WebApiBase.WebFunction("web", securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
	Public Shared Function GetRaeumeForGeschoss(ds As TORTERIODataSource, security As SecurityProviderBase, objId As String,
												providedName As String, OptionalWahlLokal As String) As DataTable
		Dim sqlObjId As String = String.Empty
		Dim listParams As List(Of DbParameter) = New List(Of DbParameter)()
		Dim raumSql = "Select DISTINCT raum.RKV_ID, 
				Case 
        WHEN raum.TUERSNR <> '' 
            THEN raum.TUERSNR 
        Else Case 
                WHEN raum.RAUMBUCHNUMMER <> '' 
                    THEN raum.RAUMBUCHNUMMER 
                Else raum.RKV_ID 
                End
				End + ' - ' + raum.NUTZUNG AS RAUM 
				, LEFT(raum.RKV_ID, 14) AS RKV_OBJID 
				From QRR_RAUM AS raum 
				Left Join(
						SELECT bf.RKV_ID, nutz.FLNUTZ_ID
						From T_FM_BELEGFLAECHE bf 
						INNER JOIN t_flnutz nutz ON nutz.FLNUTZ_ID = bf.BELEG_ID 
						INNER JOIN T_FLNORM norm ON norm.FLNORM_ID = nutz.FLNORM_ID 
						INNER JOIN T_FM_VERSION vers ON vers.id = bf.VERS_ID 
								AND vers.Bestand <> 0 
						) nutz ON nutz.RKV_ID = raum.RKV_ID 
				WHERE LEN(raum.RKV_ID) > 10 
				AND (isnull(raum.TUERSNR, '') <> '') AND nutz.FLNUTZ_ID <> '100' AND LEFT(raum.RKV_ID, 14) = @objId "


		If objId.Trim.EndsWith("-000") Then
			sqlObjId = objId.Trim.Substring(0, 6) '--> 6stellig
		Else
			sqlObjId = objId.Trim()
		End If
		listParams.Add(ds.GetNewParameter("@objId", sqlObjId))

		Dim dtRaum As DataTable = ds.RunQuery(raumSql, listParams.ToArray())

		Dim NewRowObj As DataRow = dtRaum.NewRow()
		NewRowObj("RKV_ID") = "******-***-***-***-***"
		NewRowObj("RAUM") = OptionalWahlLokal
		NewRowObj("RKV_OBJID") = "optional"
		dtRaum.Rows.Add(NewRowObj)
		Return FilterForRechte(dtRaum, security, providedName, "RKV_OBJID")
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
	Public Shared Function GetLiegObjListCombined(ds As TORTERIODataSource, security As SecurityProviderBase, ShowAbandonedBuildings As Boolean) As DataTable
		Dim sqlString As String = ""
		Dim uid = security.CurrentUser.ID
		If security.IsUserSGAdmin() Then
			sqlString += "select obj.LIEGID + '-' + obj.OBJID as rkvid, obj.BEZ, obj.LIEGID, 'Z' as Sort from T_OBJEKT as obj" & vbNewLine
			sqlString += "where LEN(obj.LIEGID + '-' + obj.OBJID)=10" & vbNewLine
		Else
			sqlString += "select distinct rkv_key as rkvid,obj.BEZ,obj.LIEGID,'Z' as Sort from fmsProject as pro" & vbNewLine
			sqlString += "left join (" & vbNewLine
			sqlString += "	select distinct fmsProject.Id as IDZ from fmsProject" & vbNewLine
			sqlString += "	left join ixXTab on fmsProject.Id=ixXTab.Id1" & vbNewLine
			sqlString += "	where (ixXTab.xid=4 and id2 in (select id2 from ixXTab where Id1=@uid and XId=1))" & vbNewLine
			sqlString += ") as fmsAssign on pro.Id=fmsAssign.IDZ" & vbNewLine
			sqlString += "right join T_OBJEKT as obj on obj.LIEGID + '-' + obj.OBJID=pro.RKV_KEY" & vbNewLine
			sqlString += "where fmsAssign.IDZ is not null and LEN(RKV_KEY)=10" & vbNewLine
		End If
		If ShowAbandonedBuildings Then sqlString += "and obj.AufgelassenDatum is null" & vbNewLine
		Dim p1 As DbParameter = ds.GetNewParameter("@uid", uid)


		Dim dt As DataTable = ds.RunQuery(sqlString, p1)
		Return dt
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
	Public Shared Function GetGeschossFilterListe(ds As TORTERIODataSource, liegId As String) As DataTable
		Dim sqlString As String = "
			Select distinct raum.RKV_KEY as  rkvid ,raum.Name as bez,LEFT(RKV_KEY,10) as objID
			from fmsProject as raum
			where ClassId = '4' and LEFT(RKV_KEY,10) = @rkvid
		"
		If liegId.EndsWith("-000") Then
			sqlString = "
				select * from
				(
					select RKV_KEY as rkvid,NAME as bez,NAMESORT, ROW_NUMBER() over (partition by left(rkv_key,6),right(rkv_key,3) order by rkv_key) rownum
					from fmsProject 
					where ClassId=4
				) as fmssort
				where   rkvid like @rkvid and fmssort.rownum = 1
				order by NameSORT"
			liegId = liegId.Substring(0, 7) & "%"
		End If

		Dim p1 As DbParameter = ds.GetNewParameter("@rkvid", liegId)

		Dim dt As DataTable = ds.RunQuery(sqlString, p1)
		Return dt
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
	Public Shared Function GetRaeumeTELVAREL(ds As TORTERIODataSource, security As SecurityProviderBase) As DataTable
		Dim sqlString As String = ""
		Dim uid = security.CurrentUser.ID
		If security.IsUserSGAdmin Then
			sqlString += "select  distinct raum.RKV_ID, case when raum.TUERSNR<>'' then raum.TUERSNR else case when raum.RAUMBUCHNUMMER<>'' then raum.RAUMBUCHNUMMER else raum.RKV_ID end end + ' - ' + raum.NUTZUNG as RAUM, LEFT(raum.RKV_ID,10) as RKV_OBJID" & vbNewLine
			sqlString += "from QRR_RAUM as raum" & vbNewLine
			sqlString += "where LEN(raum.RKV_ID)>10 order by raum"
		Else
			sqlString = "select distinct raum.RKV_ID, case when raum.TUERSNR<>'' then raum.TUERSNR else case when raum.RAUMBUCHNUMMER<>'' then raum.RAUMBUCHNUMMER else raum.RKV_ID end end + ' - ' + raum.NUTZUNG as RAUM, LEFT(raum.RKV_ID,10) as RKV_OBJID from fmsProject as pro" & vbNewLine
			sqlString += "left join (" & vbNewLine
			sqlString += "	select distinct fmsProject.Id as IDZ from fmsProject" & vbNewLine
			sqlString += "	left join ixXTab on fmsProject.Id=ixXTab.Id1" & vbNewLine
			sqlString += "	where (ixXTab.xid=4 and id2 in (select id2 from ixXTab where Id1=@uid and XId=1))" & vbNewLine
			sqlString += ") as fmsAssign on pro.Id=fmsAssign.IDZ" & vbNewLine
			sqlString += "left join QRR_RAUM as raum on left(raum.RKV_ID,14)=RKV_KEY" & vbNewLine
			sqlString += "where fmsAssign.IDZ is not null and LEN(RKV_KEY)>10 order by raum"
		End If

		Dim p1 As DbParameter = ds.GetNewParameter("@uid", uid)


		Dim dt As DataTable = ds.RunQuery(sqlString, p1)
		Return dt
	End Function
	<WebApiBase.WebFunction("web", securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
	Public Shared Function GetRaeumeInnenAussen(ds As TORTERIODataSource, security As SecurityProviderBase, tuerID As String, providedName As String) As DataTable
		Dim ktuerID = tuerID
		Dim queryr = "select * from QRR_TUER where TUER_ID = @tuerId"
		Dim dt As DataTable = ds.RunQuery(queryr, ds.GetNewParameter("@tuerId", ktuerID))
		If dt.Rows.Count = 1 Then
			Dim drTuer = dt.Rows(0)
			Dim RInnen = drTuer("ZU_RAUM_INNEN")
			Dim RAußen = drTuer("ZU_RAUM_AUSSEN")
			Dim RInnenString = RInnen.ToString()
			Dim RAußenString = RAußen.ToString()

			Dim raumsql = "select distinct raum.RKV_ID, case when raum.TUERSNR<>'' then raum.TUERSNR else case when raum.RAUMBUCHNUMMER<>'' then raum.RAUMBUCHNUMMER else raum.RKV_ID end end + ' - ' + raum.NUTZUNG as RAUM, LEFT(raum.RKV_ID,10) as RKV_OBJID
								from QRR_RAUM as raum
								where RKV_ID = @innen or RKV_ID = @aussen
								order by raum"

			Dim dtRooms As DataTable = ds.RunQuery(raumsql, ds.GetNewParameter("@innen", RInnenString), ds.GetNewParameter("@aussen", RAußenString))
			If dtRooms?.Rows.Count > 0 Then
				Return dtRooms
			End If

		End If
		Return Nothing
	End Function
	<WebApiBase.WebFunction("web", securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
	Public Shared Function GetQRCodeLiegenschaft(ds As TORTERIODataSource, security As SecurityProviderBase, liegId As String, providedName As String) As DataTable
		Dim lliegId = liegId
		Dim query = "select *,Wirtschaftskoerper + ' (' + LIEGID + '), ' + Strasse + ' ' + PLZ  as Adresse,Wirtschaftskoerper + ' (' + LIEGID + ')' as WirtMitLiegID, convert(bit,'false') as CheckCol
										from T_LIEGENSCHAFT 
										where LIEGID = @liegId
										order by Wirtschaftskoerper"
		Dim dtLieg As DataTable = ds.RunQuery(query, ds.GetNewParameter("@liegId", lliegId))
		If dtLieg?.Rows.Count > 0 Then
			Return dtLieg
		End If
		Return Nothing
	End Function
#End Region
#End Region
	Public Shared Function GetPersTypen(ds As TORTERIODataSource) As String
		Dim persTyp As String = GetWebConfigProperty(ds, WebConfig.Ticketing_PersonenTypen, "10")
		Dim PersonenTypenString As String = String.Empty
		If persTyp.Length > 2 Then
			PersonenTypenString = Replace(persTyp, ";", ",")
		Else
			PersonenTypenString = persTyp
		End If
		Return PersonenTypenString
	End Function
#Region "NameListHandling"
	<WebApiBase.WebFunction("web")>
	Public Shared Function GetPersonen(ds As TORTERIODataSource) As DataTable
		Dim PersonenTypenString As String = GetPersTypen(ds)
		Dim listParams As New List(Of DbParameter)
		Dim persTypParams As String = BuildParamListSQL(ds, listParams, PersonenTypenString.Split(","c).Select(Function(s) s.Trim()).ToList(), "persTyp")
		Dim sqlstring As String = "select pers.DSTNRZK as [OE-Kurz], RTRIM(pers.IDENT) as [Name], " & vbNewLine
		sqlstring += "tel.Handy as [telhandy], " & vbNewLine
		sqlstring += "ISNULL(tel.HauptNrBez,'') + ' ' + ISNULL(tel.Klappe,'') as [Tel-Nr], " & vbNewLine
		sqlstring += "tel.Email, pers.PNR + ' - ' +  pers.ORGBEZ as [KOST], pers.PNR from T_FMS_Person as pers" & vbNewLine
		sqlstring += "left join T_telvz_vwMitarbeiterErw as tel on Right('0000000' + convert(varchar,tel.id),7)=pers.pnr" & vbNewLine
		sqlstring += "WHERE pers.PersType in (" & persTypParams & ") and (ISNULL(pers.AUSDAT,'') = '' OR dbo.FromX8Date_DDMMYYYY(pers.AUSDAT) >= GETDATE() ) " & vbNewLine
		sqlstring += "order by pers.IDENT"
		Return ds.RunQuery(sqlstring, listParams.ToArray())
	End Function

#Region "WEBBelegung"
	<WebApiBase.WebFunction("web")>
	Public Shared Function GetPersonsBelegung(ds As TORTERIODataSource) As DataTable
		Dim PersonenTypenString As String = GetPersTypen(ds)
		Dim listParams As New List(Of DbParameter)
		Dim persTypParams As String = BuildParamListSQL(ds, listParams, PersonenTypenString.Split(","c).Select(Function(s) s.Trim()).ToList(), "persTyp")
		Dim sqlstring2 As String = "select distinct pers.PNR,bel.APFREI, pers.DSTNRZK as [OE-Kurz], RTRIM(pers.IDENT) as [Name], tel.Email, ISNULL(tel.HauptNrBez,'') as [Tel-Nr], tel.Handy as [Mobil], pers.ORGBEZ as [KOST]" & vbNewLine
		sqlstring2 += ",obj.BEZ as [Objekt], lieg.Wirtschaftskoerper as [Liegenschaft], case when raum.TUERSNR<>'' then raum.TUERSNR else case when raum.RAUMBUCHNUMMER<>'' then raum.RAUMBUCHNUMMER else raum.RKV_ID end end + ' - ' + raum.NUTZUNG  as [RAUMPerson] , LEFT(raum.RKV_ID,10) as [RKV_OBJID] " & vbNewLine
		sqlstring2 += "from T_FMS_Person as pers" & vbNewLine
		sqlstring2 += "left join T_telvz_vwMitarbeiterErw as tel on Right('0000000' + convert(varchar,tel.id),7)=pers.pnr" & vbNewLine
		sqlstring2 += "left join (" & vbNewLine
		sqlstring2 += "select bel.APFREI, bel.PNR, raum.RKV_ID from T_FM_BELEGPERS as bel " & vbNewLine
		sqlstring2 += "left join T_FM_BELEGPERS_RAUM as raum on raum.RAUMNR=bel.RAUMNR and bel.Version_ID = raum.Version_ID" & vbNewLine
		sqlstring2 += "inner join T_FM_VERSION as vers on vers.ID=bel.VERSION_ID and vers.Bestand <> 0" & vbNewLine
		sqlstring2 += "where raum.RKV_ID is not null" & vbNewLine
		sqlstring2 += "and bel.APFREI = 0" & vbNewLine
		sqlstring2 += ") as bel on bel.PNR=right('0000000'+pers.PNR,7)" & vbNewLine
		sqlstring2 += "left join QRR_RAUM as raum on raum.RKV_ID = bel.RKV_ID" & vbNewLine
		sqlstring2 += "left join T_OBJEKT as obj on CONCAT(obj.LIEGID,'-',obj.OBJID) = LEFT(raum.RKV_ID,10)" & vbNewLine
		sqlstring2 += "left join T_LIEGENSCHAFT as lieg on lieg.LIEGID = obj.LIEGID" & vbNewLine
		sqlstring2 += "WHERE" & vbNewLine
		sqlstring2 += "(" & vbNewLine
		sqlstring2 += "pers.PersType in (" & persTypParams & ") and (ISNULL(pers.AUSDAT,'') = '' OR dbo.FromX8Date_DDMMYYYY(pers.AUSDAT) >= GETDATE() )" & vbNewLine
		sqlstring2 += ")" & vbNewLine
		Return ds.RunQuery(sqlstring2, listParams.ToArray())
	End Function

	<WebApiBase.WebFunction("web")>
	Public Shared Function GetPersonByPNR(ds As TORTERIODataSource, pnr As String) As DataRow
		Dim sqlString As String = "select pers.DSTNRZK as [OE-Kurz], RTRIM(pers.IDENT) as [Name], tel.Email, ISNULL(tel.HauptNrBez,'') + ' ' + ISNULL(tel.Klappe,'') as [Tel-Nr], tel.Handy as [Mobil], pers.PNR, pers.ORGBEZ as [KOST] from T_FMS_Person as pers" & vbNewLine
		sqlString += "left join T_telvz_vwMitarbeiterErw as tel on Right('0000000' + convert(varchar,tel.id),7)=pers.pnr" & vbNewLine
		sqlString += "WHERE pers.PNR = @pnr and (ISNULL(pers.AUSDAT,'') = '' OR dbo.FromX8Date_DDMMYYYY(pers.AUSDAT) >= GETDATE() )" & vbNewLine
		sqlString += "order by pers.IDENT"

		Dim p As DbParameter = ds.GetNewParameter("@pnr", pnr)

		Dim dt As DataTable = ds.RunQuery(sqlString, p)
		If dt?.Rows?.Count > 0 Then
			Return dt.Rows(0)
		Else
			Return Nothing
		End If
	End Function

#End Region

#End Region
	Private Shared Function FilterForRechte(dt As DataTable, security As SecurityProviderBase, providedName As String, columnName As String) As DataTable
		If dt?.Rows?.Count > 0 Then
			Dim toDeleteRows As New List(Of DataRow)
			For Each dr In dt.Rows
				Dim secpol = security.GetInheritedSecPolicyProjectDependend(providedName, dr(columnName).ToString())
				If dr(columnName) <> "optional" Then
					If Not secpol.AllowRead OrElse Not secpol.AllowWrite Then
						toDeleteRows.Add(dr)
					End If
				End If
			Next
			For Each dr In toDeleteRows
				dt.Rows.Remove(dr)
			Next
			dt.AcceptChanges()
		End If

		Return dt
	End Function

#Region "Config Values"

	''' <summary>
	''' Konstanten für verfügbare Web Config Werte
	''' </summary>
	''' <remarks></remarks>
	Public Class WebConfig
#Region "RKVVIEW"
		''' <summary>
		''' String, Liste mit Modulen die JEDER sehen soll
		''' </summary>
		<System.ComponentModel.Description("String, Liste mit Modulen die JEDER sehen soll")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_Apps As String = "RKVView_Apps"
		''' <summary>
		''' String, Liste mit Modulen die NIEMAND sehen soll
		''' </summary>
		<System.ComponentModel.Description("String, Liste mit Modulen die NIEMAND sehen soll")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_AppsDisabled As String = "RKVView_AppsDisabled"
		''' <summary>
		''' String, RKVView_URL, Basis Link zum Web, wie der Kunde dann hinkommt
		''' </summary>
		<System.ComponentModel.Description("String, RKVView_URL, Basis Link zum Web, wie der Kunde dann hinkommt")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_URL As String = "RKVView_URL"
		''' <summary>
		''' String, RKVView_CostumerName der Name des Kunden
		''' </summary>
		<System.ComponentModel.Description("String, RKVView_CostumerName der Name des Kunden")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_CustomerName As String = "RKVView_CustomerName"
		''' <summary>
		''' Boolean, Checked im AD ob der User existiert bei forms authentication, ADUser und ADPasswort müssen angegeben sein wenn True, LoginDomain ist optional
		''' </summary>
		<System.ComponentModel.Description("Boolean, Checked im AD ob der User existiert bei forms authentication, ADUser und ADPasswort müssen angegeben sein wenn True, LoginDomain ist optional")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_AuthAgainstAD As String = "RKVView_AuthAgainstAD"
		''' <summary>
		''' Boolean, Ob Deeplink geht (login mit verschlüsselter UserID als loginKey)
		''' </summary>
		<System.ComponentModel.Description("Boolean, Ob Deeplink geht (login mit verschlüsselter UserID als loginKey)")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_DeeplinkEnabled As String = "RKVView_DeeplinkEnabled"
		''' <summary>
		''' String, Siehe RKVView_AuthAgainstAD, wird bei Useranfragen an den Usernamen angehängt
		''' </summary>
		<System.ComponentModel.Description("String, Siehe RKVView_AuthAgainstAD, wird bei Useranfragen an den Usernamen angehängt")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_LoginDomain As String = "RKVView_LoginDomain"
		''' <summary>
		''' String, Siehe RKVView_AuthAgainstAD, User für die Suche nach dem Benutzernamen im AD
		''' </summary>
		<System.ComponentModel.Description("String, Siehe RKVView_AuthAgainstAD, User für die Suche nach dem Benutzernamen im AD")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_ADUser As String = "RKVView_ADUser"
		''' <summary>
		''' String, Siehe RKVView_AuthAgainstAD, Passwort des User für die Suche nach dem Benutzernamen im AD
		''' </summary>
		<System.ComponentModel.Description("String, Siehe RKVView_AuthAgainstAD, Passwort des User für die Suche nach dem Benutzernamen im AD")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_ADPassword As String = "RKVView_ADPassword"
		''' <summary>
		''' Boolean, Wenn ja wird die Table dbo.WEB_Sessions für Sessions verwendet (Anwendung damit Stateless), sonst die ASP.Net Session
		''' </summary>
		<System.ComponentModel.Description("Boolean, Wenn ja wird die Table dbo.WEB_Sessions für Sessions verwendet (Anwendung damit Stateless), sonst die ASP.Net Session")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_CustomSessionEnabled As String = "RKVView_CustomSessionEnabled"
		''' <summary>
		''' Integer, Siehe RKVView_CustomSessionEnabled, Länge der Custom Session in Sekunden
		''' </summary>
		<System.ComponentModel.Description("Integer, Siehe RKVView_CustomSessionEnabled, Länge der Custom Session in Sekunden")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_SessionLength As String = "RKVView_SessionLength"
		''' <summary>
		''' Boolean, wenn True dann werden in der API Fehlermeldungen detailliert zurückgegeben
		''' </summary>
		<System.ComponentModel.Description("Boolean, wenn True dann werden in der API Fehlermeldungen detailliert zurückgegeben")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_DebugMode As String = "RKVView_DebugMode"
		''' <summary>
		''' Boolean, wenn True dann ist der Login disabled (für Windows Authentication)
		''' </summary>
		<System.ComponentModel.Description("Boolean, wenn True dann ist der Login disabled (für Windows Authentication)")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_DisableFormsLogin As String = "RKVView_DisableFormsLogin"
		''' <summary>
		''' Boolean, wenn True dann wird im UI5 statt dem Login-Dialog die Logout funktion aufgerufen, was die session zurücksetzt (wenn session kaputt ganz praktisch
		''' </summary>
		<System.ComponentModel.Description("Boolean, wenn True dann wird im UI5 statt dem Login-Dialog die Logout funktion aufgerufen, was die session zurücksetzt (wenn session kaputt ganz praktisch")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_LogoutInsteadofLogin As String = "RKVView_LogoutInsteadofLogin"
		''' <summary>
		''' Boolean, ob Passwörter im RKVView gehashed werden sollen, empfohlen auf ja wenn schon Forms
		''' </summary>
		<System.ComponentModel.Description("Boolean, ob Passwörter im RKVView gehashed werden sollen, empfohlen auf ja wenn schon Forms")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_HashPasswords As String = "RKVView_HashPasswords"
		''' <summary>
		''' String, für Postfix von Language Code usw.
		''' </summary>
		<System.ComponentModel.Description("String, für Postfix von Language Code usw.")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_CompanyShortName As String = "RKVView_CompanyShortName"

		''' <summary>
		''' String, Relativer Link zum Bild welches auf der linken Seite der oberen Navbar angezeigt werden soll
		''' </summary>
		<System.ComponentModel.Description("String, Relativer Link zum Bild welches auf der linken Seite der oberen Navbar angezeigt werden soll")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_NavbarIcon As String = "RKVView_NavbarIcon"
		''' <summary>
		''' String, Standardsprache des Web, default wenn nicht vorhanden 'de-AT'
		''' </summary>
		<System.ComponentModel.Description("String, Standardsprache des Web, default wenn nicht vorhanden 'de-AT'")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_DefaultLanguage As String = "RKVView_DefaultLanguage"		' "de-AT"
		''' <summary>
		''' String, Standardtheme des Web, default wenn nicht vorhanden 'ishstandard'
		''' </summary>
		<System.ComponentModel.Description("String, Standardtheme des Web, default wenn nicht vorhanden 'ishstandard'")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_DefaultTheme As String = "RKVView_DefaultTheme"		 '"ishstandard" "ishdesign"
		''' <summary>
		''' Integer, Welche Mindestlänge Passwörter haben sollen
		''' </summary>
		<System.ComponentModel.Description("Integer, Welche Mindestlänge Passwörter haben sollen")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_PasswordMinLength As String = "RKVView_PasswordMinLength"
		''' <summary>
		''' Boolean, Ob Passwörter Kleinbuchstaben brauchen
		''' </summary>
		<System.ComponentModel.Description("Boolean, Ob Passwörter Kleinbuchstaben brauchen")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_PasswordNeedsLowerCase As String = "RKVView_PasswordNeedsLowerCase"
		''' <summary>
		''' Boolean, Ob Passwörter Großbuchstaben brauchen
		''' </summary>
		<System.ComponentModel.Description("Boolean, Ob Passwörter Großbuchstaben brauchen")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_PasswordNeedsUpperCase As String = "RKVView_PasswordNeedsUpperCase"
		''' <summary>
		''' Boolean, Ob Passwörter Nummern brauchen
		''' </summary>
		<System.ComponentModel.Description("Boolean, Ob Passwörter Nummern brauchen")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_PasswordNeedsNumbers As String = "RKVView_PasswordNeedsNumbers"
		''' <summary>
		''' Boolean, Ob Passwörter spezielle Buchstaben brauchen
		''' </summary>
		<System.ComponentModel.Description("Boolean, Ob Passwörter spezielle Buchstaben brauchen")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_PasswordNeedsSpecialChars As String = "RKVView_PasswordNeedsSpecialChars"
		''' <summary>
		''' Integer, Sekunden die die Rechte gecached werden
		''' </summary>
		<System.ComponentModel.Description("Integer, Sekunden die die Rechte gecached werden")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_SecurityCacheDuration As String = "RKVView_SecurityCacheDuration"
		''' <summary>
		''' Boolean, wenn True dann öffnet sich die Sidebar nicht automatisch auf breiteren Devices (Desktop)
		''' </summary>
		<System.ComponentModel.Description("Boolean, wenn True dann öffnet sich die Sidebar nicht automatisch auf breiteren Devices (Desktop)")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_SideNavAutoClosed As String = "RKVView_SideNavAutoClosed"
		''' <summary>
		''' String, Username für DRARALIO SiWeb
		''' </summary>
		<System.ComponentModel.Description("String, Username für DRARALIO SiWeb")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_LROOESIWebUser As String = "RKVView_LROOEBMIUser"
		''' <summary>
		''' String, Ordner in dem die Image-Magick Bibliothek seine DLLs cached
		''' </summary>
		<System.ComponentModel.Description("String, Ordner in dem die Image-Magick Bibliothek seine DLLs cached")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_ImageMagickCacheDir As String = "RKVView_ImageMagickCacheDir"
		''' <summary>
		''' Boolean, wenn True dann wird bei der Haupt-URL nicht umgeleitet auf die richtige groß-kleinschreibung (falls bei Portalen und so nicht geht)
		''' </summary>
		<System.ComponentModel.Description("Boolean, wenn True dann wird bei der Haupt-URL nicht umgeleitet auf die richtige groß-kleinschreibung (falls bei Portalen und so nicht geht)")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_NoHomePageRedirect As String = "RKVView_NoHomePageRedirect"
		''' <summary>
		''' Boolean, ob Berichte vom PM übernommen werden sollen statt direkt im Web erstellt zu werden
		''' </summary>
		<System.ComponentModel.Description("Boolean, ob Berichte vom PM übernommen werden sollen statt direkt im Web erstellt zu werden")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_PMReports As String = "RKVView_PMReports"
		''' <summary>
		''' Boolean, ob die HotSpots für das Sichtrechnen ausgeschalten werden sollen
		''' </summary>
		<System.ComponentModel.Description("Boolean, ob die HotSpots für das Sichtrechnen ausgeschalten werden sollen")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_DisableSichtrechnen As String = "RKVView_DisableSichtrechnen"
		''' <summary>
		''' Boolean, ob ein Windows Auth Logout versucht werden soll, wenn der Log-Out Button gedrückt wird
		''' </summary>
		<System.ComponentModel.Description("Boolean, ob ein Windows Auth Logout versucht werden soll, wenn der Log-Out Button gedrückt wird")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_EnableWindowsAuthLogout As String = "RKVView_EnableWindowsAuthLogout"
		''' <summary>
		''' Boolean, ob beim runter-swipen in Android Chrome nicht neu geladen werden soll
		''' </summary>
		<System.ComponentModel.Description("Boolean, ob beim runter-swipen in Android Chrome nicht neu geladen werden soll")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_DisableSwipeDownRefresh As String = "RKVView_DisableSwipeDownRefresh"
		''' <summary>
		''' Boolean, ob OpenID Connect (OAuth2) aktiviert werden soll
		''' </summary>
		<System.ComponentModel.Description("Boolean, ob OpenID Connect (OAuth2) aktiviert werden soll")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_EnableOIDCLogin As String = "RKVView_EnableOIDCLogin"
		''' <summary>
		''' String, die Adresse, an welche OpenID Connect (OAuth2) authentifiziert werden soll
		''' </summary>
		<System.ComponentModel.Description("String, die Adresse, an welche OpenID Connect (OAuth2) authentifiziert werden soll")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_OIDCLoginURL As String = "RKVView_OIDCLoginURL"
		''' <summary>
		''' String, die ClientID, notwendig für OpenID Connect (OAuth2)
		''' </summary>
		<System.ComponentModel.Description("String, die ClientID, notwendig für OpenID Connect (OAuth2)")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_OIDCClientID As String = "RKVView_OIDCClientID"
		''' <summary>
		''' String, das Client Secret, notwendig für OpenID Connect (OAuth2)
		''' </summary>
		<System.ComponentModel.Description("String, das Client Secret, notwendig für OpenID Connect (OAuth2)")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_OIDCClientSecret As String = "RKVView_OIDCClientSecret"
		''' <summary>
		''' String, das welcher Claim bei OpenID Connect (OAuth2) den Usernamen enthält
		''' </summary>
		<System.ComponentModel.Description("String, das welcher Claim bei OpenID Connect (OAuth2) den Usernamen enthält")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_OIDCUserNameClaim As String = "RKVView_OIDCUserNameClaim"
		''' <summary>
		''' String, URL welche bei OpenID Connect (OAuth2) an die LoginURL angefügt wird, um einen Token für UserInfos zu erhalten
		''' </summary>
		<System.ComponentModel.Description("String, URL welche bei OpenID Connect (OAuth2) an die LoginURL angefügt wird, um einen Token für UserInfos zu erhalten")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_OIDCTokenURL As String = "RKVView_OIDCTokenURL"
		''' <summary>
		''' String, URL welche bei OpenID Connect (OAuth2) an die LoginURL angefügt wird, um UserInfos zu erhalten
		''' </summary>
		<System.ComponentModel.Description("String, URL welche bei OpenID Connect (OAuth2) an die LoginURL angefügt wird, um UserInfos zu erhalten")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_OIDCUserInfoURL As String = "RKVView_OIDCUserInfoURL"
		''' <summary>
		''' Boolean, ob der User wenn nicht angemeldet, direkt zum OIDC Login weitergeleitet werden soll
		''' </summary>
		<System.ComponentModel.Description("Boolean, ob der User wenn nicht angemeldet, direkt zum OIDC Login weitergeleitet werden soll")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_OIDCRedirectOnHomepage As String = "RKVView_OIDCRedirectOnHomepage"
		''' <summary>
		''' Boolean, ob die RKVView_OIDCTokenURL und RKVView_OIDCUserInfoURL automatisch vom OpenID-Endpunkt geholt werden sollen (werden bevorzugt verwendet wenn eingestellt)
		''' </summary>
		<System.ComponentModel.Description("Boolean, ob die RKVView_OIDCTokenURL und RKVView_OIDCUserInfoURL automatisch vom OpenID-Endpunkt geholt werden sollen (werden bevorzugt verwendet wenn eingestellt)")>
		<System.ComponentModel.DefaultValue(False)>
		Public Const RKVView_OIDCAutoDiscoverURLs As String = "RKVView_OIDCAutoDiscoverURLs"
		''' <summary>
		''' Boolean, ob Passwörter beim Ändern automatisch ein neues Ablaufdatum gesetzt wird
		''' </summary>
		<System.ComponentModel.Description("Boolean, ob Passwörter beim Ändern automatisch ein neues Ablaufdatum gesetzt wird")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_DoesPasswordExpire As String = "RKVView_DoesPasswordExpire"
		''' <summary>
		''' Integer, wie viele Tage ist User Passwort gültig Nach änderung
		''' </summary>
		<System.ComponentModel.Description("Integer, wie viele Tage ist User Passwort gültig Nach änderung")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_PasswordExpireDays As String = "RKVView_PasswordExpireDays"

		''' <summary>
		''' Boolean, ob Firmen User im RKV-View-Web nur 1 mal gleichzeitig angemeldet sein dürfen
		''' </summary>
		<System.ComponentModel.Description("Boolean, ob Firmen User im RKV-View-Web nur 1 mal gleichzeitig angemeldet sein dürfen")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_FirmenUserEinLogin As String = "RKVView_FirmenUserEinLogin"

		''' <summary>
		''' Boolean, Wenn True wird das Bericht Button im auftragListe gezeigt
		''' </summary>
		<System.ComponentModel.Description("Boolean, Wenn True wird das Bericht Button im auftragListe gezeigt")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_AuftragShowBerichtButton As String = "RKVView_AuftragShowBerichtButton"

		'Personal raum zuweisung
		''' <summary>
		''' Boolean, im RKVVIEWWEB Personal raum zuweisung, ob die 5 zusatzliche felder gezeigt werden soll RKVView_RaumRequired
		''' </summary>
		<System.ComponentModel.Description("Boolean, im RKVVIEWWEB Personal raum zuweisung, ob die 5 zusatzliche felder gezeigt werden soll RKVView_RaumRequired")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_ShowAdditionalFields As String = "RKVView_ShowAdditionalFields"
		''' <summary>
		''' Boolean, im RKVVIEWWEB Personal raum zuweisung, Kostenstellen und Türschildnummer verbergen für die VELDALIX
		''' </summary>
		<System.ComponentModel.Description("Boolean, im RKVVIEWWEB Personal raum zuweisung, Kostenstellen und Türschildnummer verbergen für die VELDALIX")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_KostenstelleTuerSchState As String = "RKVView_KostenstelleTuerSchState"
		''' <summary>
		''' Boolean, im RKVVIEWWEB, in PersonalRaumzuweisung ob raum pflichtFeld ist
		''' </summary>
		<System.ComponentModel.Description("Boolean, im RKVVIEWWEB, in PersonalRaumzuweisung ob raum pflichtFeld ist")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_RaumRequired As String = "RKVView_PersonalEingabe_RaumRequired"

		''' <summary>
		''' String, Wenn keine Benutzer gefunden wird, wird dieser Benutzer als Standard geladen
		''' </summary>
		<System.ComponentModel.Description("String, Wenn keine Benutzer gefunden wird, wird dieser Benutzer als Standard geladen")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_Auth_DefaultUserName As String = "RKVView_Auth_DefaultUserName"

		''' <summary>
		''' String, Domain die vom Portal übergeben wird zb.: bei DRARALIO '@portal.example'
		''' </summary>
		<System.ComponentModel.Description("String, Domain die vom Portal übergeben wird zb.: bei DRARALIO '@portal.example'")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_Auth_PortalDomain As String = "RKVView_Auth_PortalDomain"

		''' <summary>
		''' String, Was Soll für property soll im Web auftrag als title gezeigt werden
		''' </summary>
		<System.ComponentModel.Description("String, Was Soll für property soll im Web auftrag als title gezeigt werden")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_PropertyValueAsAuftragTitle As String = "RKVView_PropertyValueAsAuftragTitle"
		''' <summary>
		''' Boolean, im Web, ob das neue UI5 Version verwendet werden soll
		''' </summary>
		<System.ComponentModel.Description("Boolean, im Web, ob das neue UI5 Version verwendet werden soll")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_OpenUiFive As String = "RKVView_OpenUiFive"

		''' <summary>
		''' Boolean, wenn True dann ist der Login disabled (für Windows Authentication)
		''' </summary>
		<System.ComponentModel.Description("Boolean, wenn True dann ist der Login disabled (für Windows Authentication)")>
		<System.ComponentModel.DefaultValue("")>
		Public Const RKVView_DevDisablePasswordCheck As String = "RKVView_DevDisablePasswordCheck"

		''' <summary>
		''' Boolean, Passwortänderungsaufforderung ignorieren
		''' </summary>
		<Description("Boolean, Passwortänderungsaufforderung ignorieren")>
		<DefaultValue("false")>
		Public Const RKVView_AllowIgnorePasswordExpired As String = "RKVView_AllowIgnorePasswordExpired"

		''' <summary>
		''' Boolean, Gibt an ob Server eine Internet Anbindung hat
		''' </summary>
		<Description("Boolean, Gibt an ob Server eine Internet Anbindung hat")>
		<DefaultValue("true")>
		Public Const RKVView_InternetConnectionEnabled As String = "RKVView_InternetConnectionEnabled"

		''' <summary>
		''' Für Debugging StaticFiles handeln damit ContentUI5 Ordner nicht im WebRoot liegen muss
		''' </summary>
		<Description("Für Debugging StaticFiles handeln damit ContentUI5 Ordner nicht im WebRoot liegen muss")>
		<DefaultValue("False")>
		Public Const RKVView_RouteHandleStaticContent As String = "RKVView_RouteHandleStaticContent"

		''' <summary>
		''' Für Debugging ContentUI5 Ordner
		''' </summary>
		<Description("Für Debugging ContentUI5 Ordner")>
		<DefaultValue("False")>
		Public Const RKVView_RouteHandleStaticContent_ContentUI5Folder As String = "RKVView_RouteHandleStaticContent_ContentUI5Folder"
#End Region

#Region "Documents_Signing"
		''' <summary>
		''' String, Temporärer Name des unterschreibendes Geräts (später Auswahl hoffentlich)
		''' </summary>
		<System.ComponentModel.Description("String, Temporärer Name des unterschreibendes Geräts (später Auswahl hoffentlich)")>
		<System.ComponentModel.DefaultValue("")>
		Public Const Documents_Signing_FixedSigningRecipient As String = "Documents_Signing_FixedSigningRecipient"

		''' <summary>
		''' Boolean, Ob unterschreiben von PDF Dokumenten im Web enabled ist
		''' </summary>
		<System.ComponentModel.Description("Boolean, Ob unterschreiben von PDF Dokumenten im Web enabled ist")>
		<System.ComponentModel.DefaultValue("")>
		Public Const Documents_Signing_EnableSigning As String = "Documents_Signing_EnableSigning"

		''' <summary>
		''' String, Link an den weitergeleitet wird zum Unterschreiben
		''' </summary>
		<System.ComponentModel.Description("String, Link an den weitergeleitet wird zum Unterschreiben")>
		<System.ComponentModel.DefaultValue("")>
		Public Const Documents_Signing_URL As String = "Documents_Signing_URL"

#End Region

#Region "PlanView"
		''' <summary>
		''' Boolean, ob User im PlanView die RotationButton gespert haben oder nicht
		''' </summary>
		<System.ComponentModel.Description("Boolean, ob User im PlanView die RotationButton gespert haben oder nicht")>
		<System.ComponentModel.DefaultValue("")>
		Public Const PlanView_RotationBlockButton As String = "PlanView_RotationBlockButton"
		''' <summary>
		''' Boolean, im PlanView, im ReportFenster, ob die Status von Filter übernimmt (was selektiert ist)
		''' </summary>
		<System.ComponentModel.Description("Boolean, im PlanView, im ReportFenster, ob die Status von Filter übernimmt (was selektiert ist)")>
		<System.ComponentModel.DefaultValue("")>
		Public Const PlanView_StatusFilterBenutzen As String = "PlanView_StatusFilterBenutzen"
		''' <summary>
		''' Boolean, im PlanView, ob die Location von gerät gezeigt werden soll
		''' </summary>
		<System.ComponentModel.Description("Boolean, im PlanView, ob die Location von gerät gezeigt werden soll")>
		<System.ComponentModel.DefaultValue("")>
		Public Const PlanView_ShowDeviceLocation As String = "PlanView_ShowDeviceLocation"
		''' <summary>
		''' Integer, im PlanView, default Anlagen Icon scale
		''' </summary>
		<System.ComponentModel.Description("Integer, im PlanView, default Anlagen Icon scale")>
		<System.ComponentModel.DefaultValue("")>
		Public Const PlanView_IconBasisScale As String = "PlanView_IconBasisScale"
		''' <summary>
		''' String, im PlanView, Anzeigedaten für die Sucheleiste im CSV-Format
		''' </summary>
		<System.ComponentModel.Description("String, im PlanView, Anzeigedaten für die Sucheleiste im CSV-Format")>
		<System.ComponentModel.DefaultValue("")>
		Public Const PlanView_InfoProperties As String = "PlanView_InfoProperties"

		''' <summary>
		''' Boolean, im PlanView, ob der Error Button angezeigt werden soll(links unten)
		''' </summary>
		<System.ComponentModel.Description("Boolean, im PlanView, ob der Error Button angezeigt werden soll(links unten)")>
		<System.ComponentModel.DefaultValue("")>
		Public Const PlanView_ErrorButton As String = "PlanView_ErrorButton"

		''' <summary>
		''' String, Was Soll für property aus dem Mangel/Auftrag als Beschriftung angezeigt werden soll
		''' </summary>
		<System.ComponentModel.Description("String, Was Soll für property aus dem Mangel/Auftrag als Beschriftung angezeigt werden soll")>
		<System.ComponentModel.DefaultValue("")>
		Public Const PlanView_PINMangelBeschriftungsFeld As String = "PlanView_PINMangelBeschriftungsFeld"

		''' <summary>
		''' String, Default-Daten für einen neuen Mangel, Achtung sind nicht die MaskControlNames sondern die Bindings
		''' </summary>
		<System.ComponentModel.Description("String, Default-Daten für einen neuen Mangel, Achtung sind nicht die MaskControlNames sondern die Bindings")>
		<System.ComponentModel.DefaultValue("")>
		Public Const PlanView_MangelUsePredefinedValue As String = "PlanView_MangelUsePredefinedValue"

		''' <summary>
		''' String, Daten von letzte erstellte Mangel soll zu Default-Daten werden (pro session), das sind MaskControlNames Daten 
		''' </summary>
		<System.ComponentModel.Description("String, Daten von letzte erstellte Mangel soll zu Default-Daten werden (pro session), das sind MaskControlNames Daten ")>
		<System.ComponentModel.DefaultValue("")>
		Public Const PlanView_MangelUseLastPredefinedValue As String = "PlanView_MangelUseLastPredefinedValue"


		''' <summary>
		''' String, welche Daten sollen unter Mangel als Bestriftung gezigt werden im plan selbst
		''' </summary>
		<System.ComponentModel.Description("String, welche Daten sollen unter Mangel als Bestriftung gezigt werden im plan selbst")>
		<System.ComponentModel.DefaultValue("")>
		Public Const PlanView_MangelBeschriftung As String = "PlanView_MangelBeschriftung"

		''' <summary>
		''' String, welche Daten sollen unter Anlagen als Bestriftung gezigt werden im plan selbst
		''' </summary>
		<System.ComponentModel.Description("String, welche Daten sollen unter Anlagen als Bestriftung gezigt werden im plan selbst")>
		<System.ComponentModel.DefaultValue("")>
		Public Const PlanView_AnlageBeschriftung As String = "PlanView_AnlageBeschriftung"
#End Region

#Region "Baudokumentation"
		''' <summary>
		''' Boolean, ob das Eigenschaftenfenster angezeigt werden soll
		''' </summary>
		<Description("Boolean, ob das Eigenschaftenfenster angezeigt werden soll")>
		<DefaultValue("")>
		Public Const Baudoku_Eigenschaften As String = "Baudoku_Eigenschaften"
		''' <summary>
		''' Boolean, Ob 360FotoDokus im 'Eigene Cloud' Modus sind (360° Fotos bei den 360° Standpunkten hochladbar)
		''' </summary>
		<Description("Boolean, Ob 360FotoDokus im 'Eigene Cloud' Modus sind (360° Fotos bei den 360° Standpunkten hochladbar)")>
		<DefaultValue("")>
		Public Const Baudoku_OwnCloudMode As String = "Baudoku_OwnCloudMode"

		''' <summary>
		''' Integer, Der Auftragsbereich für Mängel in 360FotoDokus, wenn gesetzt dann sind Sie auf Aufträge bezogen
		''' </summary>
		<Description("Integer, Der Auftragsbereich für Mängel in 360FotoDokus, wenn gesetzt dann sind Sie auf Aufträge bezogen")>
		<DefaultValue("")>
		Public Const Baudoku_DokuATVBereichMaengel As String = "Baudoku_DokuATVBereichMaengel"

		''' <summary>
		''' Boolean, Ob bei den ATV Statusen kein 'kein Auftrag vorhanden' Status dazu gefügt werden soll
		''' </summary>
		<Description("Boolean, Ob bei den ATV Statusen kein 'kein Auftrag vorhanden' Status dazu gefügt werden soll")>
		<DefaultValue("")>
		Public Const Baudoku_NoKeinATVStatus As String = "Baudoku_NoKeinATVStatus"

		''' <summary>
		''' Boolean, Ob Maengelposition in 360Foto auch in Plan gespeichert wird
		''' </summary>
		<Description("Boolean, Ob Maengelposition in 360Foto auch in Plan gespeichert wird")>
		<DefaultValue("")>
		Public Const Baudoku_CreateMangelPosition As String = "Baudoku_CreateMangelPosition"

		''' <summary>
		''' Boolean, Ob die Mangel-Maske die Reduzierte Version für KM ist
		''' </summary>
		<Description("Boolean, Ob die Mangel-Maske die Reduzierte Version für KM ist")>
		<DefaultValue("")>
		Public Const Baudoku_ReducedMask As String = "Baudoku_ReducedMask"

		''' <summary>
		''' Boolean, Ob 360FotoDokus im Offline Schaltbar sind
		''' </summary>
		<Description("Boolean, Ob 360FotoDokus im Offline Schaltbar sind")>
		<DefaultValue("")>
		Public Const Baudoku_EnableOfflineUse As String = "Baudoku_EnableOfflineUse"

		''' <summary>
		''' String, Welche Filter angezeigt werden (Status;Art;Project)
		''' </summary>
		<Description("String, Welche Filter angezeigt werden (Status;Art;Project)")>
		<DefaultValue("")>
		Public Const Baudoku_MangelFilters As String = "Baudoku_MangelFilters"

		''' <summary>
		''' String, Welche Felder Bei den Mängeln in der Infofahne angezeigt werden
		''' </summary>
		<Description("String, Welche Felder Bei den Mängeln in der Infofahne angezeigt werden")>
		<DefaultValue("")>
		Public Const Baudoku_MangelFahneFields As String = "Baudoku_MangelFahneFields"

		''' <summary>
		''' Boolean, Ob die Firmen im WebPlan auf die Liegenschaft gefiltert werden
		''' </summary>
		<Description("Boolean, Ob die Firmen im WebPlan auf die Liegenschaft gefiltert werden")>
		<DefaultValue("")>
		Public Const Baudoku_FilterFirmaForLieg As String = "Baudoku_FilterFirmaForLieg"

		''' <summary>
		''' Boolean, Ob das Mangel Veranlassungs-Datum vom Auftrag ausgelesen werden soll
		''' </summary>
		<Description("Boolean, Ob das Mangel Veranlassungs-Datum vom Auftrag ausgelesen werden soll")>
		<DefaultValue("")>
		Public Const Baudoku_VeranlassungsDatumAusATV As String = "Baudoku_VeranlassungsDatumAusATV"

		''' <summary>
		''' String, Welche Controls in der Mangel (PIN) Maske im Web-Plan angezeigt werden sollen (default: 'mangelText;mangelSchaden;atvNummer;status;massnahme;veranlassungAm;erledigtAm;kommentar;art;firma;ansprechpartner;dringlichkeit;projekt;oertlichkeit;gewerk;grobkostenschaetzung;gefaehrdung;dokumente;positionen')
		''' </summary>
		<Description("String, Welche Controls in der Mangel (PIN) Maske im Web-Plan angezeigt werden sollen (default: 'mangelText;mangelSchaden;atvNummer;status;massnahme;veranlassungAm;erledigtAm;kommentar;art;firma;ansprechpartner;dringlichkeit;projekt;oertlichkeit;gewerk;grobkostenschaetzung;gefaehrdung;dokumente;positionen')")>
		<DefaultValue("")>
		Public Const Baudoku_MaskControls As String = "Baudoku_MaskControls"

		''' <summary>
		''' String, Welche Controls in der Mangel (PIN) Maske im Web-Plan validiert werden sollen (Pflichtfelder)
		''' </summary>
		<Description("String, Welche Controls in der Mangel (PIN) Maske im Web-Plan validiert werden sollen (Pflichtfelder)")>
		<DefaultValue("")>
		Public Const Baudoku_MaskValidateControls As String = "Baudoku_MaskValidateControls"

		''' <summary>
		''' String, Postfix für den Namen der WEB-Client seitigen datenbank, wenn eingetragen wird es hinten angehängt
		''' </summary>
		<Description("String, Postfix für den Namen der WEB-Client seitigen datenbank, wenn eingetragen wird es hinten angehängt")>
		<DefaultValue("")>
		Public Const Baudoku_WebDBPostfix As String = "Baudoku_WebDBPostfix"


		''' <summary>
		''' String, Stored Procedure welche die Werte zurückgibt die für einen Mangel in den Auftrag geschrieben werden sollen, wenn dieser neu erstellt wird
		''' </summary>
		<Description("String, Stored Procedure welche die Werte zurückgibt die für einen Mangel in den Auftrag geschrieben werden sollen, wenn dieser neu erstellt wird")>
		<DefaultValue("")>
		Public Const Baudoku_CreateMangelValuesProcedure As String = "Baudoku_CreateMangelValuesProcedure"

		''' <summary>
		''' String, Stored Procedure welche die Werte zurückgibt die für einen Mangel in den Auftrag geschrieben werden sollen
		''' </summary>
		<Description("String, Stored Procedure welche die Werte zurückgibt die für einen Mangel in den Auftrag geschrieben werden sollen")>
		<DefaultValue("")>
		Public Const Baudoku_UpdateMangelValuesProcedure As String = "Baudoku_UpdateMangelValuesProcedure"

		''' <summary>
		''' String, Stored Procedure welche ein Dokument vom Mangel zum Auftrag kopiert
		''' </summary>
		<Description("String, Stored Procedure welche ein Dokument vom Mangel zum Auftrag kopiert")>
		<DefaultValue("")>
		Public Const Baudoku_CopyMangelDocumentsProcedure As String = "Baudoku_CopyMangelDocumentsProcedure"
		''' <summary>
		''' Boolean, Wenn True dann werden die Comments bei den Mängeln nicht angezeigt
		''' </summary>
		<Description("Boolean, Wenn True dann werden die Comments bei den Mängeln nicht angezeigt")>
		<DefaultValue("")>
		Public Const Baudoku_HideMangelComments As String = "Baudoku_HideMangelComments"

		''' <summary>
		''' Boolean, Ob Erledigungsdatum gesetzt werden soll wenn der Mangel geschlossen werden sollen
		''' </summary>
		<Description("Boolean, Ob Erledigungsdatum gesetzt werden soll wenn der Mangel geschlossen werden sollen")>
		<DefaultValue("")>
		Public Const Baudoku_MangelErledigtDatumSetzen As String = "Baudoku_MangelErledigtDatumSetzen"
		''' <summary>
		''' Boolean, Wenn True dann wird die Historie bei den Mängeln angezeigt
		''' </summary>
		<Description("Boolean, Wenn True dann wird die Historie bei den Mängeln angezeigt")>
		<DefaultValue("")>
		Public Const Baudoku_ShowMangelHistorie As String = "Baudoku_ShowMangelHistorie"

		''' <summary>
		''' Boolean, Ob Geschlossene Mangels ausgeblendet werden sollen
		''' </summary>
		<Description("Boolean, Ob Geschlossene Mangels ausgeblendet werden sollen")>
		<DefaultValue("")>
		Public Const Baudoku_MangelClosedSetVisibility0 As String = "Baudoku_MangelClosedSetVisibility0"

		''' <summary>
		''' Boolean, Wenn True werdeb die Anlagen ausgeblendet
		''' </summary>
		<Description("Boolean, Wenn True werdeb die Anlagen ausgeblendet")>
		<DefaultValue("")>
		Public Const Baudoku_DisableAnlagen As String = "Baudoku_DisableAnlagen"

		''' <summary>
		''' Boolean, Wenn True werden die Debug Sichteinstellungen angezeigt
		''' </summary>
		<Description("Boolean, Wenn True werden die Debug Sichteinstellungen angezeigt")>
		<DefaultValue("")>
		Public Const Baudoku_DebugSichteinstellungenEnabled As String = "Baudoku_DebugSichteinstellungenEnabled"

		''' <summary>
		''' Boolean, Wenn True wirk der Datumsfilter bei der PIN Reporterstellung auf das Auftrags Beginn und Endedatum statt auf CRDAT und CHDAT von Mangel
		''' </summary>
		<Description("Boolean, Wenn True wirk der Datumsfilter bei der PIN Reporterstellung auf das Auftrags Beginn und Endedatum statt auf CRDAT und CHDAT von Mangel")>
		<DefaultValue("")>
		Public Const Baudoku_ReportFilterUseATVDat As String = "Baudoku_ReportFilterUseATVDat"

		''' <summary>
		''' String, Neue Information für Tür Navigation in 360 Fotos (Tür Attribute Deskription)
		''' </summary>
		<Description("String, Neue Information für Tür Navigation in 360 Fotos (Tür Attribute Deskription)")>
		<DefaultValue("")>
		Public Const Baudoku_TuerFahneFields As String = "Baudoku_TuerFahneFields"
		''' <summary>
		''' Boolean, Wenn True dann wird beim Report der eigene User Standardmäßig ausgewählt
		''' </summary>
		<Description("Boolean, Wenn True dann wird beim Report der eigene User Standardmäßig ausgewählt")>
		<DefaultValue("")>
		Public Const Baudoku_ReportDefaultSelf As String = "Baudoku_ReportDefaultSelf"
		''' <summary>
		''' Boolean, Wenn True dann wird beim Report vor generation nochmal eine Liste angezeigt, wo PINs abgewählt werden können
		''' </summary>
		<Description("Boolean, Wenn True dann wird beim Report vor generation nochmal eine Liste angezeigt, wo PINs abgewählt werden können")>
		<DefaultValue("")>
		Public Const Baudoku_ReportShowMangelSelection As String = "Baudoku_ReportShowMangelSelection"
		''' <summary>
		''' Boolean, Wenn True dann wird nach der Reporterstellung das Fenster nicht geschlossen (bei Listenauswahl wechsel zurück auf Filter)
		''' </summary>
		<Description("Boolean, Wenn True dann wird nach der Reporterstellung das Fenster nicht geschlossen (bei Listenauswahl wechsel zurück auf Filter)")>
		<DefaultValue("")>
		Public Const Baudoku_ReportWindowStayOpen As String = "Baudoku_ReportWindowStayOpen"
		''' <summary>
		''' Boolean, Wenn True dann wird bei dem Web Reports der ganze FMSBaum angezeigt und nicht nur der Stamm vom aktuellen Plan
		''' </summary>
		<Description("Boolean, Wenn True dann wird bei dem Web Reports der ganze FMSBaum angezeigt und nicht nur der Stamm vom aktuellen Plan")>
		<DefaultValue("")>
		Public Const Baudoku_ReportShowWholeFMSBaum As String = "Baudoku_ReportShowWholeFMSBaum"
		''' <summary>
		''' String, ein JSON mit den Einstellungen für den Bericht (Class BaudokuReportSettings)
		''' </summary>
		<Description("String, ein JSON mit den Einstellungen für den Bericht (Class BaudokuReportSettings)")>
		<DefaultValue("")>
		Public Const Baudoku_ReportSettings As String = "Baudoku_ReportSettings"

		''' <summary>
		''' Boolean, Wenn True dann wird beim Report Fenster ein Control angezeigt um den Titel des Reports einzugeben
		''' </summary>
		<Description("Boolean, Wenn True dann wird beim Report Fenster ein Control angezeigt um den Titel des Reports einzugeben")>
		<DefaultValue("")>
		Public Const Baudoku_ReportShowTitelEingabe As String = "Baudoku_ReportShowTitelEingabe"

		''' <summary>
		''' Boolean, Wenn True dann wird der Button 'Pinliste herunterladen' (nur sichtbar wenn Baudoku_ReportShowMangelSelection = True) versteckt.
		''' </summary>
		<Description("Boolean, Wenn True dann wird der Button 'Pinliste herunterladen' (nur sichtbar wenn Baudoku_ReportShowMangelSelection = True) versteckt.")>
		<DefaultValue("")>
		Public Const Baudoku_ReportMangelSelectHidePinliste As String = "Baudoku_ReportMangelSelectHidePinliste"


		''' <summary>
		''' Boolean, Wenn True dann wird der Button 'Freigeben' (nur sichtbar wenn Baudoku_ReportShowMangelSelection = True) versteckt.
		''' </summary>
		<Description("Boolean, Wenn True dann wird der Button 'Freigeben' (nur sichtbar wenn Baudoku_ReportShowMangelSelection = True) versteckt.")>
		<DefaultValue("")>
		Public Const Baudoku_ReportMangelSelectHideFreigeben As String = "Baudoku_ReportMangelSelectHideFreigeben"

#End Region

#Region "Eigenschaften"
		''' <summary>
		''' Boolean, ob leere Eigenschaften angezeigt werden soll
		''' </summary>
		<System.ComponentModel.Description("Boolean, ob leere Eigenschaften angezeigt werden soll")>
		<System.ComponentModel.DefaultValue("")>
		Public Const Eigenschaften_ShowEmpty As String = "Eigenschaften_ShowEmpty"
#End Region

#Region "Auftrag"

		''' <summary>
		''' Boolean, Ob Auftäge in einem neuen TAB oder im selben Fenster geöffnet werden sollen
		''' </summary>
		<System.ComponentModel.Description("Boolean, Ob Auftäge in einem neuen TAB oder im selben Fenster geöffnet werden sollen")>
		<System.ComponentModel.DefaultValue("")>
		Public Const Auftrag_OpenInNewTab As String = "Auftrag_OpenInNewTab"
		''' <summary>
		''' Boolean, Ob Auftäge liste Responsive layout benutzen soll
		''' </summary>
		<System.ComponentModel.Description("Boolean, Ob Auftäge liste Responsive layout benutzen soll")>
		<System.ComponentModel.DefaultValue("")>
		Public Const Auftrag_UseResponsiveLayout As String = "Auftrag_UseResponsiveLayout"
		''' <summary>
		''' Boolean, Ob Kategorie Filter gezeigt werden soll
		''' </summary>
		<System.ComponentModel.Description("Boolean, Ob Kategorie Filter gezeigt werden soll")>
		<System.ComponentModel.DefaultValue("")>
		Public Const Auftrag_DisplayKategorie As String = "Auftrag_DisplayKategorie"

#End Region

#Region "Fotodokumentation"
		''' <summary>
		''' Boolean, ob Bilder Kompromiert werden sollen und der Wert ist integer und soll sagen wie viel % von Bild qualtität soll zeigen
		''' </summary>
		<System.ComponentModel.Description("Boolean, ob Bilder Kompromiert werden sollen und der Wert ist integer und soll sagen wie viel % von Bild qualtität soll zeigen")>
		<System.ComponentModel.DefaultValue("")>
		Public Const Web_KompressImagesQuality As String = "Web_KompressImagesQuality"

#End Region

#Region "Ticketing"
		''' <summary>
		''' String, Name einer SQL Procedure mit dem Parameter @TicketID welche nach jedem Speichern jedes Tickets ausgeführt wird
		''' </summary>
		<System.ComponentModel.Description("String, Name einer SQL Procedure mit dem Parameter @TicketID welche nach jedem Speichern jedes Tickets ausgeführt wird")>
		<System.ComponentModel.DefaultValue("")>
		Public Const Ticketing_ProcedureAfterSave As String = "Ticketing_ProcedureAfterSave"
		''' <summary>
		''' String, Ui5 Welche Personen Typen in der Liste angezeigt werden sollen
		''' </summary>
		<System.ComponentModel.Description("String, Ui5 Welche Personen Typen in der Liste angezeigt werden sollen")>
		<System.ComponentModel.DefaultValue("")>
		Public Const Ticketing_PersonenTypen As String = "Ticketing_PersonenTypen"
		''' <summary>
		''' Boolean, Ui5 Ticket nur Ansprechsperson und Liegenschaft zu Pflichtfelder machen
		''' </summary>
		<System.ComponentModel.Description("Boolean, Ui5 Ticket nur Ansprechsperson und Liegenschaft zu Pflichtfelder machen")>
		<System.ComponentModel.DefaultValue("")>
		Public Const Ticketing_PflichtfelderEinschraenken As String = "Ticketing_PflichtfelderEinschränken"

		''' <summary>
		''' Boolean, Ui5 Ticket - Beim Ticketerstellen wird beim Verfasser die Handy Spalte übernommen statt Klappe 
		''' </summary>
		<System.ComponentModel.Description("Boolean, Ui5 Ticket - Beim Ticketerstellen wird beim Verfasser die Handy Spalte übernommen statt Klappe")>
		<System.ComponentModel.DefaultValue("")>
		Public Const Ticketing_UseHandyInsteadOfKlappe As String = "Ticketing_UseHandyInsteadOfKlappe"

		''' <summary>
		''' String, Zeigt in der Übersicht-Seite eine Info Text an 
		''' </summary>
		<System.ComponentModel.Description("String, Zeigt in der Übersicht-Seite eine Info Text an ")>
		<System.ComponentModel.DefaultValue("")>
		Public Const Ticketing_IndexInfoText As String = "Ticketing_IndexInfoText"
#End Region

		''' <summary>
		''' Boolean, Bei Personalbelegung(PRZ) 000er-Objekte(GESAMT) ausschließen
		''' </summary>
		<Description("Boolean, Bei Personalbelegung(PRZ) 000er-Objekte(GESAMT) ausschließen")>
		<DefaultValue("")>
		Public Const PersonalRaumZuweisung_ObjectGesamtAusschliessen As String = "PersonalRaumZuweisung_ObjectGesamtAusschliessen"

		''' <summary>
		''' Boolean, Bei True kann keine leere Zuweisung erstellt werden
		''' </summary>
		<Description("Boolean, Bei True kann keine leere Zuweisung erstellt werden")>
		<DefaultValue("")>
		Public Const Brandschutz_BehebungsverantwortlichePflichtFeld As String = "Brandschutz_BehebungsverantwortlichePflichtFeld"

		''' <summary>
		''' Boolean, Bei True wird ein Dropdown für Art angezeigt
		''' </summary>
		<Description("Boolean, Bei True wird ein Dropdown für Art angezeigt")>
		<DefaultValue("")>
		Public Const Brandschutz_RundgangArtDropdown As String = "Brandschutz_RundgangArtDropdown"


		''' <summary>
		''' Boolean, Bei True wird auf das Objekt bezogen, sonst nur Liegenschaft
		''' </summary>
		<Description("Boolean, Bei True wird auf das Objekt bezogen, sonst nur Liegenschaft")>
		<DefaultValue("")>
		Public Const Brandschutz_BrandschutzbuchObjektabhaengig As String = "Brandschutz_BrandschutzbuchObjektabhaengig"

		''' <summary>
		''' Boolean, Bei True wird Brandschutz, bzw. (das gesamte RKV-View Web) gegen die AD authentifiziert
		''' </summary>
		<Description("Boolean, Bei True wird Brandschutz, bzw. (das gesamte RKV-View Web) gegen die AD authentifiziert")>
		<DefaultValue("")>
		Public Const Brandschutz_AuthAgainstAD As String = "Brandschutz_AuthAgainstAD"

		''' <summary>
		''' Boolean, True zeigt alle Nodes an, False zeigt nur die exportierten Webpläne an
		''' </summary>
		<Description("Boolean, True zeigt alle Nodes an, False zeigt nur die exportierten Webpläne an")>
		<DefaultValue("")>
		Public Const FMS_Show_EmptyEntries As String = "FMS_Show_EmptyEntries"

		''' <summary>
		''' Boolean, ob die Eigenschaften der Anlage dynamisch in der Detailansicht der Anlage angezeigt werden sollen
		''' </summary>
		<Description("Boolean, ob die Eigenschaften der Anlage dynamisch in der Detailansicht der Anlage angezeigt werden sollen")>
		<DefaultValue("")>
		Public Const DOX_GetDetailsForHID_Dynamic As String = "DOX_GetDetailsForHID_Dynamic"

		''' <summary>
		''' String, Name einer Stored Procedure welche für Dox-Invtar authentication bereitstellt?
		''' </summary>
		<Description("String, Name einer Stored Procedure welche für Dox-Invtar authentication bereitstellt?")>
		<DefaultValue("")>
		Public Const DOXInv_WinAuthProcedure As String = "DOXInv_WinAuthProcedure"

		''' <summary>
		''' String, Wenn im QR-Code eine HID sein soll, und es nicht gefunden wird, kann hier ein Prefix angegeben werden für ein 2tes mal suchen
		''' </summary>
		<Description("String, Wenn im QR-Code eine HID sein soll, und es nicht gefunden wird, kann hier ein Prefix angegeben werden für ein 2tes mal suchen")>
		Public Const DOX_QRLinkFallbackPrefix As String = "DOX_QRLinkFallbackPrefix"

		''' <summary>
		''' String, API-Key für AI-Integration
		''' </summary>
		<Description("String, API-Key für AI-Integration")>
		<DefaultValue("None")>
		Public Const AI_APIKEY As String = "AI_ApiKey"

		''' <summary>
		''' String, LLM-Provider
		''' </summary>
		<Description("String, LLM-Provider")>
		<DefaultValue("None")>
		Public Const AI_PROVIDER As String = "AI_Provider"

		''' <summary>
		''' String, API-Key für GPT-Integration
		''' </summary>
		<Description("String, API-Key für GPT-Integration")>
		<DefaultValue("None")>
		Public Const AI_ENDPOINT As String = "AI_Endpoint"

		''' <summary>
		''' String, ID Des Assistants (benötigt für GPT)
		''' </summary>
		<Description("String, ID Des Assistants (benötigt für GPT)")>
		<DefaultValue("None")>
		Public Const AI_ASSISTANTID As String = "AI_AssistantID"

		''' <summary>
		''' Integer, Zeitspanne für Timeouts (Default: 45) bei bedarf mehr NIEMALS WENIGER. IN SEKUNDEN
		''' </summary>
		<Description("Integer, Zeitspanne für Timeouts (Default: 45) bei bedarf mehr NIEMALS WENIGER. IN SEKUNDEN")>
		<DefaultValue("45")>
		Public Const AI_TIMEOUTSPAN As String = "AI_TimeOut"

		''' <summary>
		''' String, ModelName für Azure 
		''' </summary>
		<Description("String, ModelName für Azure ")>
		<DefaultValue("gpt-4o")>
		Public Const AI_MODELNAME As String = "AI_ModelName"

		''' <summary>
		''' String, ClientID T-API
		''' </summary>
		<Description("String, ClientID T-API")>
		<DefaultValue("None")>
		Public Const Tesla_Client_ID As String = "TClient_ID"

		''' <summary>
		''' String, ClientSecret T-API
		''' </summary>
		<Description("String, ClientSecret T-API")>
		<DefaultValue("None")>
		Public Const Tesla_Client_Secret As String = "TClient_Secret"

		''' <summary>
		''' String, ClientSecret T-API
		''' </summary>
		<Description("String, ClientSecret T-API")>
		<DefaultValue("eu")>
		Public Const Tesla_Vehicle_Region As String = "TVehicle_Region"
	End Class
	''' <summary>
	''' Konstanten für verfügbare Usersettings
	''' </summary>
	''' <remarks></remarks>
	Public Class UserSettings
		''' <summary>
		''' Sprache des Benutzers, string, gleich wie global localizations CultureInfo name zb.: "de-CH"(Deutsch Schweiz)
		''' </summary>
		Public Const Language As String = "Language"

		''' <summary>
		''' String, Theme des Benutzers links und rechts im UI5 auch TORTERIO Wpf theme also zb. "ishstandard" "ishdesign" etc,
		''' </summary>
		Public Const Theme As String = "Theme"
		''' <summary>
		''' string, user session key für encryption
		''' </summary>
		Public Const EncryptKey As String = "EncryptKey"
		''' <summary>
		''' String, die LSUser ID
		''' </summary>
		Public Const LSUserID As String = "LSUserID"
		''' <summary>
		''' Boolean, ob LSUser ein Admin ist
		''' </summary>
		Public Const LSIsAdmin As String = "LSIsAdmin"
		''' <summary>
		''' Kostenstelle die im Inventur App als Default verwendet wird
		''' </summary>
		Public Const Inventur_DefaultKostenstelle As String = "Inventur_DefaultKostenstelle"
		''' <summary>
		''' Standort der im Inventur App startseite als Default verwendet wird
		''' </summary>
		Public Const Inventur_DefaultStandort As String = "Inventur_DefaultStandort"
		''' <summary>
		''' Raumzuweisung die als Default im Inventur App verwendet wird
		''' </summary>
		Public Const Inventur_DefaultRaumzuweisung As String = "Inventur_DefaultRaumzuweisung"
		''' <summary>
		''' Boolean, Default Einstellung für Überschreibschutz
		''' </summary>
		Public Const Inventur_DefaultOverwrite As String = "Inventur_DefaultOverwrite"

		Public Const Auftrag_StandortFilter As String = "Auftrag_StandortFilter"
	End Class

	<WebApiBase.WebDataType()>
	Public Class WebUserData
		Public Property userid As Integer
		Public Property username As String
		Public Property isloggedin As Boolean
		Public Property lang As String
		Public Property theme As String
		Public Property passwordExpired As Boolean
		Public Property isSGAdmin As Boolean
		Public Property allowIgnorePasswordExpired As Boolean
		Public Property dbLogEnabled As Boolean
	End Class

	Public Class ClientSecPolicy
		Public Property GroupLevel As Integer
		Public Property AllowRead As Boolean
		Public Property AllowWrite As Boolean

		Public Sub New(policy As ISecurityPolicy)
			Me.GroupLevel = policy.GroupLevel
			Me.AllowRead = policy.AllowRead
			Me.AllowWrite = policy.AllowWrite
		End Sub

	End Class
#End Region

	<WebApiBase.WebFunction("web", requestType:=WebApiBase.WebFunction.RequestTypes.GET, securityType:=WebApiBase.WebFunction.WebSecurityType.None, exportType:=WebApiBase.WebFunction.JSExportType.None)>
	Public Shared Function GetUserdata(ds As TORTERIODataSource, user As WebApiBase.RKVViewWebUser, security As ISecurityProvider) As WebUserData
		Dim userdata As New WebUserData() With {
			.userid = -1,
			.username = "",
			.isloggedin = False,
			.lang = "de",
			.theme = GetWebConfigProperty(ds, WebConfig.RKVView_DefaultTheme, "ishstandard"),
			.passwordExpired = False,
			.isSGAdmin = False,
			.allowIgnorePasswordExpired = GetWebConfigBoolean(ds, WebConfig.RKVView_AllowIgnorePasswordExpired, False),
			.dbLogEnabled = False
		}
		If Not user Is Nothing AndAlso Not user.IsAnonymous() Then
			userdata.username = user.Name
			userdata.userid = user.ID
			userdata.lang = GetUserConfigProperty(ds, user.ID, "Language", userdata.lang)
			userdata.theme = GetUserConfigProperty(ds, user.ID, "Theme", userdata.theme)
			userdata.isloggedin = True
			userdata.passwordExpired = (user.PasswordExpireDate.HasValue AndAlso user.PasswordExpireDate.Value < DateTime.Now)
			userdata.isSGAdmin = security.IsUserSGAdmin()
			If userdata.isSGAdmin Then
				userdata.dbLogEnabled = CType(ds, TORTERIOSqlServerDS).DBLogEnabled
			End If
		End If
		Return userdata
	End Function

	<WebApiBase.WebFunction("web")>
	Public Shared Function GetClientSecPolicy(security As SecurityProviderBase, providedName As String, rkvIds As List(Of String)) As Object
		Dim secPol As ISecurityPolicy
		If (rkvIds.Count > 1) Then
			secPol = security.GetInheritedSecPolicyProjectDependend(providedName, rkvIds.ToArray())
		ElseIf (rkvIds.Count = 1) Then
			secPol = security.GetInheritedSecPolicyProjectDependend(providedName, rkvIds(0))
		Else
			secPol = security.GetInheritedSecPolicy(providedName)
		End If

		Return New ClientSecPolicy(secPol)
	End Function

	<WebApiBase.WebFunction("web", requestType:=WebApiBase.WebFunction.RequestTypes.GET)>
	Public Shared Function GetUserListe(ds As TORTERIODataSource) As DataTable
		Return ds.RunQuery("SELECT [Id],[User],[Name],[PNR],[DSTNRZK],[Email],[Organisation] FROM [dbo].[ixUser] Where [Status] = 10")
	End Function


	<WebApiBase.WebFunction("web", securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
	Public Shared Function GetCloudFotoDokuInfo(ds As TORTERIODataSource, security As SecurityProviderBase) As Dictionary(Of String, Object)
		Dim retDic = GetWebPlanInfo(ds, security)
		retDic.Add("owncloud", GetWebConfigBoolean(ds, WebConfig.Baudoku_OwnCloudMode))
		retDic.Add("disablelogin", GetWebConfigBoolean(ds, WebConfig.RKVView_DisableFormsLogin))

		Return retDic
	End Function
	<WebApiBase.WebFunction("web")>
	Public Shared Function GetWebConfigRotationSetting(ds As TORTERIODataSource, security As SecurityProviderBase) As Boolean
		Return GetWebConfigBoolean(ds, WebConfig.PlanView_RotationBlockButton)
	End Function
	<WebApiBase.WebFunction("web")>
	Public Shared Function GetWebPlanInfo(ds As TORTERIODataSource, security As SecurityProviderBase) As Dictionary(Of String, Object)
		Dim ret = New Dictionary(Of String, Object)()
		ret.Add("auftragmangel", GetWebConfigInteger(ds, WebConfig.Baudoku_DokuATVBereichMaengel, 10000))
		ret.Add("keinATVStatus", GetWebConfigBoolean(ds, WebConfig.Baudoku_NoKeinATVStatus))
		ret.Add("reducedmask", GetWebConfigBoolean(ds, WebConfig.Baudoku_ReducedMask))
		ret.Add("maskcontrols", GetWebConfigProperty(ds, WebConfig.Baudoku_MaskControls))
		ret.Add("maskvalidatecontrols", GetWebConfigProperty(ds, WebConfig.Baudoku_MaskValidateControls))
		ret.Add("enableoffline", GetWebConfigBoolean(ds, WebConfig.Baudoku_EnableOfflineUse, True))
		ret.Add("mangelFilters", GetWebConfigProperty(ds, WebConfig.Baudoku_MangelFilters))
		ret.Add("mangelFahneFields", GetWebConfigProperty(ds, WebConfig.Baudoku_MangelFahneFields))
		ret.Add("hideMangelComments", GetWebConfigBoolean(ds, WebConfig.Baudoku_HideMangelComments))
		ret.Add("pmReports", GetWebConfigBoolean(ds, WebConfig.RKVView_PMReports))
		ret.Add("eigenschaftFenster", GetWebConfigBoolean(ds, WebConfig.Baudoku_Eigenschaften))
		ret.Add("showMangelHistorie", GetWebConfigBoolean(ds, WebConfig.Baudoku_ShowMangelHistorie))
		ret.Add("reportDefaultSelf", GetWebConfigBoolean(ds, WebConfig.Baudoku_ReportDefaultSelf))
		ret.Add("planLocalizations", GetWebPlanLocalizations(ds, security))
		ret.Add("mangelErledigtDatumSetzen", GetWebConfigBoolean(ds, WebConfig.Baudoku_MangelErledigtDatumSetzen))
		ret.Add("mangelClosedSetVisibility0", GetWebConfigBoolean(ds, WebConfig.Baudoku_MangelClosedSetVisibility0))
		ret.Add("reportShowMangelSelection", GetWebConfigBoolean(ds, WebConfig.Baudoku_ReportShowMangelSelection))
		ret.Add("reportShowTitelEingabe", GetWebConfigBoolean(ds, WebConfig.Baudoku_ReportShowTitelEingabe))
		ret.Add("reportStayOpen", GetWebConfigBoolean(ds, WebConfig.Baudoku_ReportWindowStayOpen))
		ret.Add("reportMangelSelectHidePinListe", GetWebConfigBoolean(ds, WebConfig.Baudoku_ReportMangelSelectHidePinliste))
		ret.Add("reportMangelSelectHideFreigeben", GetWebConfigBoolean(ds, WebConfig.Baudoku_ReportMangelSelectHideFreigeben))
		ret.Add("disableAnlagen", GetWebConfigBoolean(ds, WebConfig.Baudoku_DisableAnlagen))
		ret.Add("debugSichtEnabled", GetWebConfigBoolean(ds, WebConfig.Baudoku_DebugSichteinstellungenEnabled))
		ret.Add("StatusFilterBenutzen", GetWebConfigBoolean(ds, WebConfig.PlanView_StatusFilterBenutzen))
		ret.Add("ShowDeviceLocation", GetWebConfigBoolean(ds, WebConfig.PlanView_ShowDeviceLocation))
		ret.Add("IconBasisScale", GetWebConfigInteger(ds, WebConfig.PlanView_IconBasisScale, -1))
		ret.Add("InfoProperties", GetWebConfigProperty(ds, WebConfig.PlanView_InfoProperties))
		ret.Add("ErrorButton", GetWebConfigBoolean(ds, WebConfig.PlanView_ErrorButton))
		ret.Add("BeschriftungsFeld", GetWebConfigProperty(ds, WebConfig.PlanView_PINMangelBeschriftungsFeld))
		ret.Add("mangelUsePredefinedValue", GetWebConfigProperty(ds, WebConfig.PlanView_MangelUsePredefinedValue))
		ret.Add("mangelUseLastPredefinedValue", GetWebConfigProperty(ds, WebConfig.PlanView_MangelUseLastPredefinedValue))
		ret.Add("mangelBeschriftung", GetWebConfigProperty(ds, WebConfig.PlanView_MangelBeschriftung))
		ret.Add("anlageBeschriftung", GetWebConfigProperty(ds, WebConfig.PlanView_AnlageBeschriftung))
		Dim auftragsbereich = GetWebConfigInteger(ds, WebConfig.Baudoku_DokuATVBereichMaengel, 10000)
		Dim statusliste = New List(Of Integer)
		If auftragsbereich > 0 Then
			Dim statusDt = FMAuftragsverwaltung.GetStatus(ds, auftragsbereich, False)
			For Each dr In statusDt?.Rows
				If (IsDBNull(dr("ClosedState")) OrElse dr("ClosedState") = 0) AndAlso dr("statusnum") <> 70 Then
					statusliste.Add(dr("statusnum"))
				End If
			Next
		End If
		ret.Add("statusFilter", statusliste)
		If Not security Is Nothing Then
			ret.Add("SecPolBaudoku", FMWebLayer.PrepareSecPol(security.GetInheritedSecPolicy("Baudokumentation")))
			ret.Add("SecPolFotos", FMWebLayer.PrepareSecPol(security.GetInheritedSecPolicy("BaudokumentationFotos")))
			ret.Add("SecPolMarkup", FMWebLayer.PrepareSecPol(security.GetInheritedSecPolicy("Markup")))
			ret.Add("SecPolBaudokuRestrictToCompany", FMWebLayer.PrepareSecPol(security.GetInheritedSecPolicy("Baudokumentation_RestrictToCompany")))
			ret.Add("AI_Analyze", LLMExtensions.IsLLLMConfigured(ds) AndAlso LLMExtensions.IsBaudokuAIAllowed(security) AndAlso LLMExtensions.IsServerInternetConnectionEnabled(ds))

		Else
			ret.Add("SecPolBaudoku", FMWebLayer.EmptySecPol())
			ret.Add("SecPolFotos", FMWebLayer.EmptySecPol())
			ret.Add("SecPolMarkup", FMWebLayer.EmptySecPol())
			ret.Add("SecPolBaudokuRestrictToCompany", FMWebLayer.EmptySecPol())
			ret.Add("AI_Analyze", False)
		End If

		Return ret
	End Function

	Public Shared Function GetWebPlanLocalizations(ds As TORTERIODataSource, security As SecurityProviderBase) As Dictionary(Of String, String)
		Dim retDic As New Dictionary(Of String, String)

		'Localizations
		Dim mylang = FMWebLayer.GetUserConfigProperty(ds, security.CurrentUser.ID, UserSettings.Language, "de-AT")
		Dim custlang As String = GetWebConfigProperty(ds, WebConfig.RKVView_CompanyShortName, "")

		Dim mainLang As String = "de-AT"
		If mylang.StartsWith("en") Then
			mainLang = "en"
		End If

		Dim dt = FMWebLayer.GetLocalizationsStartingWith(ds, "WEB.plan.", mainLang, custlang)

		If dt?.Rows.Count > 0 Then
			For Each drsec In dt.Rows
				If Not retDic.ContainsKey(drsec("ResourceKey").ToString()) Then
					retDic.Add(drsec("ResourceKey").ToString(), drsec("ResourceValue").ToString())
				End If
			Next
		End If

		Return retDic
	End Function

	Public Shared Function GetRKVViewWebURL(ds As TORTERIODataSource) As String
		Dim sURL As String = GetWebConfigProperty(ds, WebConfig.RKVView_URL)

		If String.IsNullOrEmpty(sURL) Then
			sURL = PropertyService.Get(Configs.RKVView_Web_RootURL)
		End If

		Return sURL
	End Function

	''' <summary>
	''' Baut aus Mehreren Parameter einen IN-Where-Teil zb.: "@paramX0,@paramX1"
	''' Und fügt in die übergebene Parameterliste jedem Parameter einen DbParameter hinzu
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="paramList">Wird mit den DbParameter Werten gefüllt</param>
	''' <param name="data"></param>
	''' <param name="paramName"></param>
	''' <returns></returns>
	Public Shared Function BuildParamListSQL(ds As TORTERIODataSource, paramList As List(Of DbParameter), data As List(Of String), paramName As String) As String
		Dim counter As Integer = 0
		Dim paramsSqlString As String = ""
		For Each str As String In data
			Dim paramStr As String = "@" & paramName & counter.ToString()
			paramsSqlString &= paramStr & ","
			paramList.Add(ds.GetNewParameter(paramStr, str))
			counter += 1
		Next
		paramsSqlString = paramsSqlString.TrimEnd(","c)
		Return paramsSqlString
	End Function

	<WebApiBase.WebFunction("web")>
	Public Shared Function GetKostenstellen(ds As TORTERIODataSource, security As SecurityProviderBase, idFilter As String, rechteFilter As Boolean) As DataTable
		If rechteFilter Then
			Dim dtOrgCopy = FMKostenLayer.SelectKostenstellenList(ds, security, security.CurrentUser.Organisation, False, String.Empty)
			For Each dr In dtOrgCopy.Rows
				dr("NAME") = dr("ID") & " - " & dr("NAME")
			Next
			Return dtOrgCopy
		Else
			Return FMAuftragsverwaltung.GetKostenstellenFiltered(ds, idFilter)
		End If
	End Function

	<WebApiBase.WebFunction("web")>
	Public Shared Function GetKostenstelleName(ds As TORTERIODataSource, security As SecurityProviderBase, kostId As String) As String
		Dim sqlstring As String = "Select ID + ' - ' + NAME as NAME from T_KOSTEN where ID = @kostId"

		Dim dt As DataTable = ds.RunQuery(sqlstring, ds.GetNewParameter("@kostId", kostId))
		If dt?.Rows?.Count > 0 Then
			Return dt.Rows(0)("NAME")
		Else
			Return ""
		End If
	End Function

	''' <summary>
	''' Report bin daten werden in der Dokumentenablage unter DocServer abgelegt
	''' und in Report Tabelle eingetragen mit entsprechend relation und doc key
	''' Wird auch für Letzte Berichte vom PIN benötigt (mittels keytype=RKV und IDVALUE 01)
	''' </summary>
	''' <param name="ds">database</param>
	''' <param name="param">Parameters from a report</param>
	''' <returns></returns>
	Public Shared Function SaveToDocumentDepot(ds As XMLStructure.TORTERIODataSource, param As BaseReportParam) As Integer
		Return SaveToDocumentDepot(ds, param.Bytes, param.DocKey, param.ErstellerID, param.ReportName,
								   param.Extension, param.Aktenzeichen, param.DocWid, param.DocCat, param.Beschreibung,
								   param.Titel)
	End Function

	''' <summary>
	''' Report bin daten werden in der Dokumentenablage unter DocServer abgelegt
	''' und in Report Tabelle eingetragen mit entsprechend relation und doc key
	''' Wird auch für Letzte Berichte vom PIN benötigt (mittels keytype=RKV und IDVALUE 01)
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="bytes"></param>
	''' <param name="docKey"></param>
	''' <param name="erstellerID"></param>
	''' <param name="reportName"></param>
	''' <param name="extension"></param>
	''' <param name="aktenzeichen"></param>
	''' <returns></returns>
	Public Shared Function SaveToDocumentDepot(ds As XMLStructure.TORTERIODataSource,
											   bytes As Byte(),
											   docKey As String,
											   erstellerID As String,
											   reportName As String,
											   extension As String,
											   aktenzeichen As String,
											   wid As Integer,
											   catId As Integer) As Integer
		Return SaveToDocumentDepot(ds, bytes, docKey, erstellerID, reportName, extension, aktenzeichen, wid, catId,
							Path.GetFileNameWithoutExtension(reportName) & extension,
							Path.GetFileNameWithoutExtension(reportName) & extension)
	End Function

	Public Shared Function SaveToDocumentDepot(ds As XMLStructure.TORTERIODataSource,
							   bytes As Byte(),
							   docKey As String,
							   erstellerID As String,
							   reportName As String,
							   extension As String,
							   aktenzeichen As String,
							   wid As Integer,
							   catId As Integer,
							   bezeichnung As String,
							   label As String) As Integer

		Dim doc = New TORTERIO.BLL.Documents.Document()
		doc.KeyType = Documents.DocumentHelper.DocumentKeyType.RKV
		doc.Sub_Key_Type = String.Empty
		doc.Sub_Key_Value = String.Empty
		doc.Key = docKey
		doc.SourceFile = Path.GetFileNameWithoutExtension(reportName) & extension
		doc.Category = catId
		doc.Word = wid
		doc.Label = label
		doc.Name = doc.SourceFile
		doc.Bezeichnung = bezeichnung
		doc.Kurzinfo = ""
		doc.SetDataAndCompress(bytes)
		doc.DataType = Documents.DocumentHelper.DocumentDataType.Database
		doc.Aktenzeichnung = aktenzeichen
		doc.Ext = extension

		Return Documents.DocumentHelper.AddDocument(doc, ds, Nothing, CInt(erstellerID))
	End Function


#Region "Firma"

	Public Shared Function IsFirmenUser(ds As TORTERIODataSource, userId As Integer) As Boolean
		Dim sqlstring = "select * from ixUser u
			inner join T_FMS_Person p on u.PNR = p.PNR
			where p.PersType = 10005 and u.Id = @userId"
		Dim prPNR As DbParameter = ds.GetNewParameter("@userId", userId)
		Dim dt As DataTable = ds.RunQuery(sqlstring, prPNR)
		If dt?.Rows.Count > 0 Then
			Return True
		Else
			Return False
		End If
	End Function
#End Region


	Public Shared Function HtmlToPlainText(html As String) As String
		Dim rxLine As Regex = New Regex("<(br|BR)\s{0,1}\/{0,1}>", RegexOptions.Multiline)
		Dim rxStyle As Regex = New Regex("<[^>]*(>|$)", RegexOptions.Multiline)
		Dim rxWhitespace As Regex = New Regex("(>|$)(\W|\n|\r)+<", RegexOptions.Multiline)
		Dim Output As String = html
		Output = WebUtility.HtmlDecode(Output)
		Output = rxWhitespace.Replace(Output, "><")
		Output = rxLine.Replace(Output, Environment.NewLine)
		Output = rxStyle.Replace(Output, String.Empty)
		Return Output
	End Function

	<WebApiBase.WebFunction("web", requestType:=WebApiBase.WebFunction.RequestTypes.GET)>
	Public Shared Function GetCurrentUserEmail(security As SecurityProviderBase) As Object
		Return security.CurrentUser.EMail
	End Function

	<WebApiBase.WebFunction("web", requestType:=WebApiBase.WebFunction.RequestTypes.POST)>
	Public Shared Sub SaveColumnWeb(ds As TORTERIODataSource, security As SecurityProviderBase, bereich As String, subBereich As String, coll As List(Of Object))
		FMWPFLayer.DeleteListenAnsicht(ds, bereich, subBereich, security.CurrentUser.ID)

		For Each col In coll
			If Not col("Width") Is Nothing AndAlso Not col("Width").ToString() = String.Empty Then
				FMWPFLayer.SaveListenansicht(ds, bereich, subBereich, security.CurrentUser.ID, col("Name"), FMWPFLayer.ColumnSettings.Width.ToString(), col("Width"))
			End If
			FMWPFLayer.SaveListenansicht(ds, bereich, subBereich, security.CurrentUser.ID, col("Name"), FMWPFLayer.ColumnSettings.Index.ToString(), col("Index"))
			If col("IsSorted") Then
				FMWPFLayer.SaveListenansicht(ds, bereich, subBereich, security.CurrentUser.ID, col("Name"), FMWPFLayer.ColumnSettings.WebSort.ToString(), col("SortOrder"))
			End If
		Next

	End Sub

	<WebApiBase.WebFunction("web")>
	Public Shared Sub SaveColumnWidthWeb(ds As TORTERIODataSource, security As SecurityProviderBase, bereich As String,
										 subBereich As String, spaltenName As String, width As Integer)
		FMWPFLayer.SaveListenansicht(ds, bereich, subBereich, security.CurrentUser.ID, spaltenName, FMWPFLayer.ColumnSettings.Width.ToString(), width)
	End Sub

	<WebApiBase.WebFunction("web")>
	Public Shared Sub SaveColumnIndexWeb(ds As TORTERIODataSource, security As SecurityProviderBase, bereich As String, subBereich As String, spaltenName As String, index As Integer)
		FMWPFLayer.SaveListenansicht(ds, bereich, subBereich, security.CurrentUser.ID, spaltenName, FMWPFLayer.ColumnSettings.Index.ToString(), index)
	End Sub

	<WebApiBase.WebFunction("web")>
	Public Shared Sub AddToLog(security As SecurityProviderBase, stuff As String)
		Call LogHandler.LogInfo(GetType(FMWebLayer), CStr(security.CurrentUser.ID) & "-" & stuff)
	End Sub

	<WebApiBase.WebFunction("web")>
	Public Shared Function DebugGetSecProvider(ds As TORTERIODataSource, security As SecurityProviderBase) As Object
		Dim ret = New Dictionary(Of String, Object)

		If GetWebConfigBoolean(ds, WebConfig.RKVView_DebugMode) Then
			Dim provByName = security.SecPolicesProjectDependend
			For Each provName In provByName
				Dim secPol = provName.Value
				Dim properties = New Dictionary(Of String, Object)
				properties.Add("Description", secPol.Description)
				properties.Add("ProvidedName", secPol.ProvidedName)
				properties.Add("AllowRead", secPol.AllowRead)
				properties.Add("AllowWrite", secPol.AllowWrite)
				properties.Add("Group", secPol.Group)
				properties.Add("GroupIds", secPol.GroupIds)
				properties.Add("GroupLevel", secPol.GroupLevel)

				ret.Add(provName.Key, properties)
			Next
		End If

		Return ret
	End Function

	<WebApiBase.WebFunction("web")>
	Public Shared Sub ToggleDBLogging(ds As TORTERIODataSource, security As ISecurityProvider)
		If security.IsUserSGAdmin() Then
			Dim torterioDB As TORTERIOSqlServerDS = TryCast(ds, TORTERIOSqlServerDS)
			If Not torterioDB Is Nothing Then
				torterioDB.DBLogEnabled = Not torterioDB.DBLogEnabled
			End If
		End If
	End Sub

	<WebApiBase.WebFunction("web", requestType:=WebApiBase.WebFunction.RequestTypes.GET, securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
	Public Shared Function GetQRCodeFromString(ds As TORTERIODataSource, security As ISecurityProvider, url As String) As WebApiBase.TORTERIOWebResponse
		Dim imageQr = QRCode.QRCode.GetQRCode(url, 220, QRCode.QRCode.BorderSize.None)
		Using ms As New MemoryStream()
			imageQr.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
			Return New WebApiBase.TORTERIOWebResponse(MimeTypeMappings.GetMimeForFile(".png"), ms.ToArray(),
												 "qrcode.png", True, HttpStatusCode.OK)
		End Using
	End Function


	<WebApiBase.WebFunction("web", requestType:=WebApiBase.WebFunction.RequestTypes.GET, securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
	Public Shared Function GetQRCodeAsDataURIFromString(ds As TORTERIODataSource, security As ISecurityProvider, url As String) As String
		Dim imageQr = QRCode.QRCode.GetQRCode(url, 220, QRCode.QRCode.BorderSize.None)
		Using ms As New MemoryStream()
			imageQr.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
			Dim byteImage = "data:image/png;base64," + Convert.ToBase64String(CType(ms.ToArray(), Byte()))
			Return byteImage
		End Using
	End Function
	<WebApiBase.WebFunction("web", requestType:=WebApiBase.WebFunction.RequestTypes.GET)>
	Public Shared Function GetLiegenschaftenRechtFilter(ds As TORTERIODataSource, security As SecurityProviderBase, Optional ProvidedName As String = "") As List(Of FMKostenLayer.Kst_Lieg)
		Dim data = security.GetInheritedSecPolicy(ProvidedName)
		Dim listOfLiegs = New List(Of FMKostenLayer.Kst_Lieg)
		If data.GroupLevel <= 500 Then
			Dim dt = ds.RunQuery("Select * from T_LIEGENSCHAFT")
			For Each dr In dt.Rows
				listOfLiegs.Add(New FMKostenLayer.Kst_Lieg(DirectCast(dr, DataRow)))
			Next
			For Each Lieg In listOfLiegs.ToList()
				Dim data2 = security.GetInheritedSecPolicyProjectDependend(ProvidedName, Lieg.LiegId)
				If data2.AllowWrite = False Then
					listOfLiegs.Remove(Lieg)
				End If
			Next
		End If
		Return listOfLiegs
	End Function

End Class
