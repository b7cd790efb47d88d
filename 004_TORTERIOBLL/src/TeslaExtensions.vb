' Links accounts on a remote vehicle fleet API to local records and calls that API for them. An
' OAuth authorization code (teslaauth) or a caller-supplied token pair (RegisterViaAccessToken)
' yields an access and refresh token. RegisterUser then lists the account's vehicles with the
' access token and stores each vin with the refresh token in T_Tesla_List. Later per-vehicle calls
' go through GetTokens, which swaps the stored refresh token for a fresh pair and writes the new
' refresh token back before the access token is used for wake-up or data requests. Each request
' builds its own HttpClient and blocks on the result, and credentials are re-read from web config
' entries on every call.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports System.Runtime.Remoting.Contexts
Imports System.Data.Common
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports System.Security.Principal
Public Class TeslaExtensions
    ''' <summary>
    ''' {region_code} is replaced by TeslaCredentials.vehicle_region and {vehicle_tag} in an
    ''' endpoint constant by a vehicle code, and the two are then joined; with region eu and code
    ''' ABC123, VehicleDataEndpoint becomes the path /api/1/vehicles/ABC123/vehicle_data on the eu
    ''' host.
    ''' </summary>
    Public Const TeslaBaseUri As String = "https://fleet-api.prd.{region_code}.vn.cloud.tesla.com"
    Public Const VehicleDataEndpoint As String = "/api/1/vehicles/{vehicle_tag}/vehicle_data"

    Public Const VehicleServiceDataEndpoint As String = "/api/1/vehicles/{vehicle_tag}/service_data"
    Public Const VehicleWakeUpEndPoint As String = "/api/1/vehicles/{vehicle_tag}/wake_up"
    Public Const VehicleListEndPoint As String = "/api/1/vehicles"
    ''' <summary>
    ''' Token endpoint shared by the authorization-code grant in teslaauth and the refresh-token
    ''' grant in GetNewAccessTokenFromRefreshToken.
    ''' </summary>
    Public Const TeslaAuthUri As String = "https://auth.tesla.com/oauth2/v3/token"

    ''' <summary>
    ''' Settings needed for API calls; CreateTeslaConfig does not fill in dev_token.
    ''' </summary>
    Public Class TeslaCredentials
        Public Property dev_token As String
        Public Property client_id As String
        Public Property client_secret As String
        Public Property vehicle_region As String

        ''' <summary>
        ''' Called on a throwaway instance, it returns a separate filled-in object, or Nothing when
        ''' the client id or secret is absent; each caller in this class checks for Nothing before
        ''' going on.
        ''' </summary>
        Public Function CreateTeslaConfig(ds As TORTERIODataSource) As TeslaCredentials
            Dim clientId = FMWebLayer.GetWebConfigProperty(ds, "TClient_ID", Nothing)
            Dim clientSecret = FMWebLayer.GetWebConfigProperty(ds, "TClient_Secret", Nothing)
            ' Region falls back to eu when no entry exists, and it selects the host in every
            ' vehicle URL built here.
            Dim Region = FMWebLayer.GetWebConfigProperty(ds, "TVehicle_Region", "eu")

            ' Comparing with = rather than Is means an empty string is treated like a missing
            ' value.
            If clientId = Nothing OrElse clientSecret = Nothing Then
                LogHandler.LogError(GetType(BLL.TeslaExtensions), "TeslaConfig Failed to Create. (Check DB Entries)")
                Return Nothing
            End If

            Return New TeslaCredentials With {.client_id = clientId, .client_secret = clientSecret, .vehicle_region = Region}
        End Function
    End Class
    ''' <summary>
    ''' Completes the authorization-code grant: code is exchanged for tokens, the account's vehicles
    ''' are registered, and the raw token response body is returned with status OK. The attribute
    ''' sets securityType None, unlike RegisterViaAccessToken below.
    ''' </summary>
    <WebFunction("tesla", requestType:=WebFunction.RequestTypes.GET, securityType:=WebFunction.WebSecurityType.None)>
    Public Shared Function teslaauth(ds As TORTERIODataSource, code As String) As TORTERIOWebResponse
        Dim credentials = New TeslaCredentials().CreateTeslaConfig(ds)
        If credentials Is Nothing Then
            Return New TORTERIOWebResponse("TeslaConfig Failed to Create. (Check DB Entries)", HttpStatusCode.InternalServerError)
        End If

        Dim client = New HttpClient()

        ' Under the OAuth authorization-code grant, redirect_uri has to match the one used when
        ' the code was issued.
        Dim content = New FormUrlEncodedContent(New Dictionary(Of String, String) From {
    {"grant_type", "authorization_code"},
    {"client_id", credentials.client_id},
    {"client_secret", credentials.client_secret},
   {"code", code},
            {"audience", "https://fleet-api.prd.eu.vn.cloud.tesla.com/"},
    {"redirect_uri", "https://portal.example/app/auth"}
        })
        ' Task.Run moves the awaits onto the thread pool, so blocking on .Result below waits for
        ' the whole post-and-read chain without the caller's context being needed to resume it.
        Dim responseTask = System.Threading.Tasks.Task.Run(Of String)(
           Async Function() Await (Await client.PostAsync(TeslaAuthUri, content)).Content.ReadAsStringAsync())
        Dim res As String = responseTask.Result
        LogHandler.LogInfo(GetType(BLL.TeslaExtensions), $"Tesla_UAT: {vbNewLine} token response received")

        ' GetTokensFromResponse returns (access, refresh); RegisterUser lists vehicles with the
        ' access token and stores only the refresh token.
        Dim userTokens = GetTokensFromResponse(res)
        RegisterUser(ds, userTokens, credentials)

        Return New TORTERIOWebResponse(res, HttpStatusCode.OK)
    End Function

    ''' <summary>
    ''' Registers new User within DB
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="usertoken"></param>
    ''' <param name="refreshtoken"></param>
    ''' <returns></returns>
    <WebFunction("tesla", requestType:=WebFunction.RequestTypes.GET)>
    Public Shared Function RegisterViaAccessToken(ds As TORTERIODataSource, usertoken As String, refreshtoken As String) As TORTERIOWebResponse
        Dim credentials = New TeslaCredentials().CreateTeslaConfig(ds)
        If credentials Is Nothing Then
            Return New TORTERIOWebResponse("TeslaConfig Failed to Create. (Check DB Entries)", HttpStatusCode.InternalServerError)
        End If

        ' Skips the code exchange; the caller's pair is passed in the same (access, refresh) order
        ' that GetTokensFromResponse produces.
        RegisterUser(ds, New ValueTuple(Of String, String)(usertoken, refreshtoken), credentials)

        Return New TORTERIOWebResponse("Action Success", HttpStatusCode.OK)
    End Function


    ''' <summary>
    ''' Refreshes the vehicle's tokens and posts a wake-up; the remote body is appended to the fixed
    ''' text and OK is returned whatever the remote status.
    ''' </summary>
    Public Shared Function WakeUpCar(ds As TORTERIODataSource, vehicleId As String) As TORTERIOWebResponse
        Dim credentials = New TeslaCredentials().CreateTeslaConfig(ds)
        If credentials Is Nothing Then
            Return New TORTERIOWebResponse("TeslaConfig Failed to Create. (Check DB Entries)", HttpStatusCode.InternalServerError)
        End If

        ' Item1 is the fresh access token; by this point GetTokens has already stored the new
        ' refresh token.
        Dim usertoken = GetTokens(ds, vehicleId, credentials)

        Return New TORTERIOWebResponse("Car Woken Up" + WakeUpTesla(vehicleId, usertoken.Item1, credentials), HttpStatusCode.OK)
    End Function

    ''' <summary>
    ''' These two wrappers differ only in the endpoint template they pass on.
    ''' </summary>
    Public Shared Function GetVehicleSystemData(ds As TORTERIODataSource, vehicleId As String) As String
        Return GetVehicleDataInternal(ds, VehicleDataEndpoint, vehicleId)
    End Function
    Public Shared Function GetVehicleServiceData(ds As TORTERIODataSource, vehicleId As String) As String
        Return GetVehicleDataInternal(ds, VehicleServiceDataEndpoint, vehicleId)
    End Function

    ''' <summary>
    ''' Unlike WakeUpCar, a missing configuration yields Nothing here rather than an error response.
    ''' </summary>
    Public Shared Function GetVehicleDataInternal(ds As TORTERIODataSource, endpoint As String, vehicleId As String) As String
        Dim credentials = New TeslaCredentials().CreateTeslaConfig(ds)
        If credentials Is Nothing Then
            Return Nothing
        End If

        Dim usertoken = GetTokens(ds, vehicleId, credentials)

        Return GetVehicleDataFromEndpoint(endpoint, vehicleId, usertoken.Item1, credentials)
    End Function
    ''' <summary>
    ''' Returns the response body as text without checking the HTTP status, so an error body from
    ''' the API comes back the same way as data.
    ''' </summary>
    Public Shared Function GetVehicleDataFromEndpoint(endpoint As String, vehiclecode As String, usertoken As String, credentials As TeslaCredentials) As String
        Dim wakeUpUrl As String = TeslaBaseUri.Replace("{region_code}", credentials.vehicle_region) & endpoint.Replace("{vehicle_tag}", vehiclecode)
        Dim client = GetDefaultHttpClient(usertoken)

        Dim responseTask = System.Threading.Tasks.Task.Run(Of String)(
        Async Function() Await (Await client.GetAsync(wakeUpUrl)).Content.ReadAsStringAsync())
        Dim res As String = responseTask.Result
        Return res
    End Function


    ''' <summary>
    ''' Builds the URL like GetVehicleDataFromEndpoint but sends a POST with no content, the same
    ''' form the wake-up call uses.
    ''' </summary>
    Public Shared Function PostVehicleDataFromEndpoint(endpoint As String, vehiclecode As String, usertoken As String, credentials As TeslaCredentials) As String
        Dim wakeUpUrl As String = TeslaBaseUri.Replace("{region_code}", credentials.vehicle_region) & endpoint.Replace("{vehicle_tag}", vehiclecode)
        Dim client = GetDefaultHttpClient(usertoken)

        Dim responseTask = System.Threading.Tasks.Task.Run(Of String)(
            Async Function() Await (Await client.PostAsync(wakeUpUrl, Nothing)).Content.ReadAsStringAsync())
        Dim res As String = responseTask.Result
        Return res
    End Function
    ''' <summary>
    ''' No return type is declared, so the response comes back as Object; teslaauth ignores it.
    ''' </summary>
    Public Shared Function RegisterUser(ds As TORTERIODataSource, tokens As ValueTuple(Of String, String), credentials As TeslaCredentials)
        ' The vin of each listed vehicle becomes its CarID, the key later used to find its refresh
        ' token.
        Dim vehicles = GetVehiclesForAccount(tokens.Item1, credentials)
        ' Every vehicle on the account is stored with the same refresh token.
        AddVehiclesToDB(ds, vehicles, tokens.Item2)
        Return New TORTERIOWebResponse("User and Vehicles Registered", HttpStatusCode.OK)
    End Function
    ''' <summary>
    ''' Has to be used everytime when a Tesla Car wants to be controlled
    ''' 
    ''' </summary>
    ''' <param name="vehiclecode"></param>
    ''' <returns>A usertoken</returns>
    Public Shared Function GetTokens(ds As TORTERIODataSource, vehiclecode As String, credentials As TeslaCredentials) As ValueTuple(Of String, String)
        ' Reads the token saved for this vehicle by AddVehiclesToDB or by an earlier call here.
        Dim refreshtoken = GetRefreshTokenFromDB(ds, vehiclecode)
        Dim tokens = GetNewAccessTokenFromRefreshToken(refreshtoken, credentials)
        ' Saving the new refresh token before returning makes the next GetTokens call for this
        ' vehicle start from the token this exchange produced, not the one it consumed; since the
        ' update is per CarID, other vehicles registered with the same token keep the older value.
        UpdateRefreshTokenForVehicle(ds, vehiclecode, tokens.Item2)
        Return tokens
    End Function


    ''' <summary>
    ''' Posts to the wake_up endpoint for the vehicle and returns the body unparsed.
    ''' </summary>
    Private Shared Function WakeUpTesla(vehicleId As String, usertoken As String, credentials As TeslaCredentials) As String
        Dim wakeUpUrl As String = TeslaBaseUri.Replace("{region_code}", credentials.vehicle_region) & VehicleWakeUpEndPoint.Replace("{vehicle_tag}", vehicleId)
        Dim client = GetDefaultHttpClient(usertoken)

        Dim responseTask = System.Threading.Tasks.Task.Run(Of String)(
        Async Function() Await (Await client.PostAsync(wakeUpUrl, Nothing)).Content.ReadAsStringAsync())
        Dim res As String = responseTask.Result
        Return res
    End Function

    Public Shared Function GetVehiclesForAccount(usertoken As String, credentials As TeslaCredentials) As List(Of VehicleInfos)
        Dim vehiclesUrl As String = TeslaBaseUri.Replace("{region_code}", credentials.vehicle_region) + VehicleListEndPoint
        Dim client = GetDefaultHttpClient(usertoken)

        Dim responseTask = System.Threading.Tasks.Task.Run(Of String)(
           Async Function() Await (Await client.GetAsync(vehiclesUrl)).Content.ReadAsStringAsync())
        Dim res As String = responseTask.Result

        Dim vehicles = New List(Of VehicleInfos)
        ' A body that is not JSON, lacks a response array, or holds non-object entries lands in
        ' the Catch; vehicles added before the failure stay in the list, so the result may be
        ' partial or empty.
        Try
            Dim json = JsonConvert.DeserializeObject(res)
            ' Reads each entry's display_name and vin; the vin becomes VehicleID.
            For Each v As JObject In json("response")
                vehicles.Add(New VehicleInfos With {
                .DisplayName = CType(v("display_name"), String),
                .VehicleID = CType(v("vin"), String)
                })
            Next
        Catch
            LogHandler.LogError(GetType(TeslaExtensions), "Couldn't read VehicleList")
        End Try

        Return vehicles

    End Function
    ''' <summary>
    ''' Sends the refresh-token grant, which carries the client id but no client secret, and returns
    ''' the new (access, refresh) pair.
    ''' </summary>
    Public Shared Function GetNewAccessTokenFromRefreshToken(refreshtoken As String, credentials As TeslaCredentials) As ValueTuple(Of String, String)
        Dim client = New HttpClient()

        Dim content = New FormUrlEncodedContent(New Dictionary(Of String, String) From {
{"grant_type", "refresh_token"},
{"client_id", credentials.client_id},
{"refresh_token", refreshtoken}
})

        Dim responseTask = System.Threading.Tasks.Task.Run(Of String)(
           Async Function() Await (Await client.PostAsync(TeslaAuthUri, content)).Content.ReadAsStringAsync())
        Dim res As String = responseTask.Result

        Return GetTokensFromResponse(res)

    End Function

    ''' <summary>
    ''' A fresh InsertUpateManager per vehicle gives each insert only that vehicle's parameters; an
    ''' empty list writes nothing.
    ''' </summary>
    Public Shared Function AddVehiclesToDB(ds As TORTERIODataSource, vehicles As List(Of VehicleInfos), refreshtoken As String)
        For Each v In vehicles
            Dim inupmgr As New InsertUpateManager(ds, "T_Tesla_List")
            inupmgr.AddDataParameter("CarID", v.VehicleID)
            inupmgr.AddDataParameter("DisplayName", v.DisplayName)
            inupmgr.AddDataParameter("RefreshToken", refreshtoken)
            inupmgr.PerformInsert()
        Next
    End Function

    Public Shared Function GetRefreshTokenFromDB(ds As TORTERIODataSource, vehiclecode As String) As String
        ' Parameterised lookup by CarID, which holds the vin stored at registration.
        Dim sql = $"select RefreshToken from T_Tesla_List where CarID = @vehiclecode"
        Dim tbl = ds.RunQuery(sql, ds.GetNewParameter("@vehiclecode", vehiclecode))
        ' With ?., a Nothing table gives a Nothing comparison, which If treats as false; no table,
        ' no row and several rows all take the error branch.
        If tbl?.Rows.Count = 1 Then
            Return tbl.Rows.Item(0)("RefreshToken")
        Else
            LogHandler.LogError(GetType(TeslaExtensions), "Error Getting Access Token, Multiple IDs or None (Check DB T_Tesla_List)")
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Only the row whose CarID matches is overwritten; if none matches, nothing changes.
    ''' </summary>
    Public Shared Function UpdateRefreshTokenForVehicle(ds As TORTERIODataSource, vehicleCode As String, refreshToken As String)
        Dim sql = $"update T_Tesla_List set RefreshToken = @refreshtoken where CarID = @vehiclecode"
        Dim parameters As New List(Of DbParameter)
        parameters.Add(ds.GetNewParameter("@refreshtoken", refreshToken))
        parameters.Add(ds.GetNewParameter("@vehiclecode", vehicleCode))
        ds.RunQuery(sql, parameters.ToArray)
    End Function


    ''' <summary>
    ''' The parameter is the token endpoint's JSON body, not an authorization code. The tuple order
    ''' is (access_token, refresh_token), and callers rely on it: Item1 goes into bearer headers,
    ''' Item2 into storage.
    ''' </summary>
    Public Shared Function GetTokensFromResponse(code As String) As ValueTuple(Of String, String)
        Dim json = JsonConvert.DeserializeObject(code)
        Dim refreshtoken = json("refresh_token")
        Dim acccesstoken = json("access_token")

        Return New ValueTuple(Of String, String)(acccesstoken, refreshtoken)
    End Function

    ''' <summary>
    ''' Creates a new client per call that sends the access token as a Bearer Authorization header
    ''' on each request.
    ''' </summary>
    Public Shared Function GetDefaultHttpClient(usertoken As String) As HttpClient
        Dim client = New HttpClient()
        client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", usertoken)
        Return client
    End Function

    ''' <summary>
    ''' One vehicle from the account list; DisplayName and VehicleID come from display_name and vin.
    ''' </summary>
    Public Class VehicleInfos
        Public Property DisplayName As String
        Public Property RefreshToken As String
        Public Property VehicleID As String
    End Class

End Class
