' Logs in to the Astrometry.net web API, caches the session key and submits an image for plate
' solving by URL, with a search hint built from the caller's right ascension and declination. Init
' stores the FITS file and image, then calls Connect; Solve calls Connect again, which returns at
' once while a session is held. UploadImage builds the parameters, and SendRequest wraps them in
' the request-json form field, posts them and turns the JSON reply into an UploadResult. Every
' HTTP call blocks on .Result. Option Compare Text makes the = and <> string tests here
' case-insensitive, so a status of "Success" also counts.
Option Compare Text
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net.Http
Imports Newtonsoft.Json

Namespace PhotoRT
Public Class AstrometryNetSolver_web : Inherits AstrometricSolverBase
    Dim ApiKey As String = "YOUR_ASTROMETRY_NET_API_KEY"
    ''' <summary>
    ''' Empty until Connect stores the key from the login reply; once set, Connect returns True
    ''' without contacting the server, and no code in this class resets it.
    ''' </summary>
    Dim SessionId As String = ""

    Sub New(mPM As PersistentMemory)
        MyBase.New(mPM)
    End Sub

    Overrides Function Name() As String
        Return "AstrometryNet web"
    End Function

    ''' <summary>
    ''' Resets ExtractedStarsLoaded for the new file and returns the login result; the file and
    ''' image fields are set even when the login fails.
    ''' </summary>
    Overrides Function Init(mParentFitsFile As FitsFile) As Boolean
        ParentFitsFile = mParentFitsFile
        ExtractedStarsLoaded = False
        ParentFitsImage = mParentFitsFile.MyFitsImage
        Return Connect()
    End Function

    ''' <summary>
    ''' Posts the API key as JSON inside the request-json form field and expects a flat JSON object
    ''' with a session entry. A non-success status or a reply without session returns False; when
    ''' anything throws, the Catch falls through and the Boolean result keeps its default, False.
    ''' </summary>
    Overrides Function Connect(Optional foo As Boolean = True) As Boolean
        Try
            If SessionId <> "" Then Return True

            Using client As New HttpClient()
                Dim request As New Dictionary(Of String, String) From {
                    {"request-json", JsonConvert.SerializeObject(New With {.apikey = ApiKey})}
                }
                Dim response As HttpResponseMessage = client.PostAsync("https://nova.astrometry.net/api/login", New FormUrlEncodedContent(request)).Result

                If response.IsSuccessStatusCode Then
                    Dim result As String = response.Content.ReadAsStringAsync().Result
                    Dim resultDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(result)

                    If resultDict.ContainsKey("session") Then
                        SessionId = resultDict("session")
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End Using

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Returns the fixed version text only when a session can be held, so calling it may trigger a
    ''' login.
    ''' </summary>
    Overrides Function VersionNbr() As String
        If Connect() Then
            Return "1.0.0"
        End If

        Return "Connection failed"
    End Function

    Overrides Function SupportsBlindSolving() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The file name is sent as the "url" parameter, so it must be reachable by the web service.
    ''' Returns False when the login fails, the upload is refused or any step throws.
    ''' </summary>
    Overrides Function Solve(ParentFitsFile As FitsFile, mFitsImage As MyFITS.FITSImage, RAhours As Double, DECdegrees As Double) As Boolean
        Dim fn As String = ParentFitsFile.FileName

        Try
            If Not Connect() Then
                ErrorMessage = "Could not establish connection with Astrometry.net web server"
                Return False
            End If

            ' The coordinates become the search-center hint in UploadImage; on failure the
            ' server's error text is copied to ErrorMessage for the caller.
            Dim result As UploadResult = UploadImage(fn, RAhours, DECdegrees)
            If Not result.Success Then ErrorMessage = result.ErrorMessage

            Return result.Success

        Catch ex As Exception
            ' ErrorMessage is left as it was before this call.
            Return False
        End Try
    End Function


#Region "Old way of coding - deprecated. Working though and left here for now... "

    ''' <summary>
    ''' Posts the hint as separate form fields rather than one request-json value, and tells apart
    ''' an HTTP failure, a reply without status and a non-success status.
    ''' </summary>
    Private Function UploadImage_old(imagePath As String, RAhours As Double, DECdegrees As Double) As UploadResult
        Using client As New HttpClient()
            Dim scalelower As Double = 0.1
            Dim scaleupper As Double = 5
            Dim centerRa As Double = RAhours * 15
            Dim dec As Double = DECdegrees
            Dim radius As Double = 2

            ' Build the request content with the required parameters.
            Dim uploadParams As New Dictionary(Of String, String) From {
                {"url", imagePath},
                {"session", SessionId},
                {"scale_lower", scalelower.ToString(Globalization.CultureInfo.InvariantCulture)},  ' Convert double to string
                {"scale_upper", scaleupper.ToString(Globalization.CultureInfo.InvariantCulture)},  ' Convert double to string
                {"center_ra", centerRa.ToString(Globalization.CultureInfo.InvariantCulture)},      ' Convert double to string
                {"center_dec", dec.ToString(Globalization.CultureInfo.InvariantCulture)},          ' Convert double to string
                {"radius", radius.ToString(Globalization.CultureInfo.InvariantCulture)}            ' Convert double to string
            }

            ' Send the request asynchronously.
            Dim response As HttpResponseMessage = client.PostAsync("https://nova.astrometry.net/api/url_upload", New FormUrlEncodedContent(uploadParams)).Result

            ' Process the response.
            If response.IsSuccessStatusCode Then
                Dim resultContent As String = response.Content.ReadAsStringAsync().Result
                Dim resultDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(resultContent)

                If resultDict.ContainsKey("status") Then
                    If resultDict("status") = "success" AndAlso resultDict.ContainsKey("job") Then
                        Return New UploadResult(True, resultDict("job"), Nothing)
                    Else
                        Dim errorMessage As String = If(resultDict.ContainsKey("errormessage"), resultDict("errormessage"), "Unknown error")
                        Return New UploadResult(False, Nothing, errorMessage)
                    End If
                Else
                    Return New UploadResult(False, Nothing, "Invalid response format: " & resultContent)
                End If
            Else
                Return New UploadResult(False, Nothing, "API Error: " & response.ReasonPhrase)
            End If
        End Using
    End Function


    ''' <summary>
    ''' Builds the same hint and sends it through SendRequest; the invariant culture makes every
    ''' number use a decimal point whatever the machine's locale.
    ''' </summary>
    Private Function UploadImage(imagePath As String, RAhours As Double, DECdegrees As Double) As UploadResult
        Dim scalelower As Double = 0.1
        Dim scaleupper As Double = 5
        ' 24 hours span 360 degrees, so 2.5 h becomes 37.5 degrees.
        Dim centerRa As Double = RAhours * 15
        Dim dec As Double = DECdegrees
        Dim radius As Double = 2



        Dim uploadParams As New Dictionary(Of String, String) From {
                {"session", SessionId},
                {"url", imagePath},
                {"scale_lower", scalelower.ToString(Globalization.CultureInfo.InvariantCulture)},  ' Convert double to string
                {"scale_upper", scaleupper.ToString(Globalization.CultureInfo.InvariantCulture)},  ' Convert double to string
                {"center_ra", centerRa.ToString(Globalization.CultureInfo.InvariantCulture)},      ' Convert double to string
                {"center_dec", dec.ToString(Globalization.CultureInfo.InvariantCulture)},          ' Convert double to string
                {"radius", radius.ToString(Globalization.CultureInfo.InvariantCulture)}            ' Convert double to string
        }

        Dim result As UploadResult = SendRequest("url_upload", uploadParams)

        Return result
    End Function

#End Region

    ''' <summary>
    ''' Success with a job entry gives the job id; any other status gives the server's errormessage
    ''' or "Unknown error"; a reply without status gives the raw text. Network and parse errors
    ''' reach the caller, and Solve catches them.
    ''' </summary>
    Public Function SendRequest(ByVal service As String, ByVal args As Dictionary(Of String, String), Optional ByVal fileArgs As Tuple(Of String, Byte()) = Nothing) As UploadResult
        Dim jsonArgs As String = JsonConvert.SerializeObject(args)
        ' Strips the quotes from any JSON string made only of digits with an optional decimal
        ' part, so "37.5" is sent as 37.5; "-12.5" keeps its quotes because the pattern has no
        ' minus sign, and an all-digit session key would become a number too.
        jsonArgs = Regex.Replace(jsonArgs, """(\d+(\.\d+)?)""", "$1")

        Dim url As String = "https://nova.astrometry.net/api/" & service
        If fileArgs IsNot Nothing Then

        Else
            Dim formData As New Dictionary(Of String, String) From {
            {"request-json", jsonArgs}
        }
            ' The body is sent as raw bytes with no Content-Type header, since the headers
            ' dictionary stays empty.
            Dim encodedFormData As Byte() = Encoding.UTF8.GetBytes(UrlEncode(formData))

            Dim headers As New Dictionary(Of String, String)

            Dim response As String = PerformHttpRequest(url, "POST", encodedFormData, headers)
            ' Values parse as Object, so nested replies are accepted and each is compared through
            ' ToString(); a body that is not a JSON object throws.
            Dim responseJson As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(response)

            If responseJson.ContainsKey("status") Then
                If responseJson("status").ToString() = "success" AndAlso responseJson.ContainsKey("job") Then
                    Return New UploadResult(True, responseJson("job").ToString(), Nothing)
                Else
                    Dim errorMessage As String = If(responseJson.ContainsKey("errormessage"), responseJson("errormessage").ToString(), "Unknown error")
                    Return New UploadResult(False, Nothing, errorMessage)
                End If
            Else
                Return New UploadResult(False, Nothing, "Invalid response format: " & response)
            End If
        End If
    End Function

    ''' <summary>
    ''' Example: key "a b" and value "x&amp;y" give "a%20b=x%26y"; pairs follow the dictionary's
    ''' order, and an empty dictionary gives an empty string.
    ''' </summary>
    Public Function UrlEncode(data As Dictionary(Of String, String)) As String
        Dim separator As String = "&"
        Return String.Join(separator, data.Select(Function(kvp) $"{Uri.EscapeDataString(kvp.Key)}={Uri.EscapeDataString(kvp.Value)}"))
    End Function

    ''' <summary>
    ''' Returns the response body whatever the status code, so an error status reaches SendRequest
    ''' only as the text the server sent.
    ''' </summary>
    Public Function PerformHttpRequest(url As String, method As String, data As Byte(), headers As Dictionary(Of String, String)) As String
        Using client As New HttpClient()
            Dim request As New HttpRequestMessage(New HttpMethod(method), url)
            request.Content = New ByteArrayContent(data)

            For Each header As KeyValuePair(Of String, String) In headers
                request.Headers.Add(header.Key, header.Value)
            Next

            If method.ToUpper() <> "GET" Then
                request.Content = New ByteArrayContent(data)
            End If

            Dim response As HttpResponseMessage = client.SendAsync(request).Result
            Return response.Content.ReadAsStringAsync().Result
        End Using
    End Function

    ''' <summary>
    ''' Matches nine built-in numeric types and writes each as a JSON double, so an Integer 5
    ''' becomes 5.0.
    ''' </summary>
    Public Class NumericJsonConverter
        Inherits JsonConverter

        Public Overrides Function CanConvert(objectType As Type) As Boolean
            Return objectType Is GetType(Double) OrElse objectType Is GetType(Decimal) OrElse
               objectType Is GetType(Single) OrElse objectType Is GetType(Integer) OrElse
               objectType Is GetType(Long) OrElse objectType Is GetType(UInteger) OrElse
               objectType Is GetType(ULong) OrElse objectType Is GetType(Short) OrElse
               objectType Is GetType(UShort)
        End Function

        Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
            If value Is Nothing Then
                writer.WriteNull()
            Else
                writer.WriteValue(Convert.ToDouble(value))
            End If
        End Sub

        Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
            Throw New NotImplementedException()
        End Function
    End Class


    ''' <summary>
    ''' Every constructor call in this file sets JobId only on success and ErrorMessage only on
    ''' failure, leaving the other Nothing.
    ''' </summary>
    Public Class UploadResult
        Public Property Success As Boolean
        Public Property JobId As String
        Public Property ErrorMessage As String

        Public Sub New(success As Boolean, jobId As String, errorMessage As String)
            Me.Success = success
            Me.JobId = jobId
            Me.ErrorMessage = errorMessage
        End Sub
    End Class

End Class
End Namespace
