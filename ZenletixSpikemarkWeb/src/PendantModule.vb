Imports System.Text
Imports Zenletix.SpikemarkCore
Imports Nancy
Imports Nancy.Responses
Imports Newtonsoft.Json

''' <summary>
''' Nancy module for the pendant: it serves the index page listing the show's stagehands and answers
''' the pendant's POST lookups with JSON. The lookups also record the selection and watchdog
''' activity on the shared WebServer.Instance.Pendant object.
''' </summary>
Public Class PendantModule
    Inherits NancyModule

    ''' <summary>
    ''' Every route is registered here as a lambda that captures spikemarkShow, so each request
    ''' reads the show's current Stagehands collection rather than a copy made at startup.
    ''' </summary>
    Public Sub New(spikemarkShow As Show)

        MyBase.Get("/") =
         Function(args)

             Dim motors As New List(Of SimpleMotor)
             Dim motorGroups As New List(Of SimpleMotorGroup)
             Dim fxs As New List(Of Models.SimpleFx)

             ' Each stagehand is sorted into at most one of motors or motorGroups by trying each
             ' cast. An Fx is handled separately, so one object can land in fxs as well.
             For Each stagehand In spikemarkShow.Stagehands
                 Dim m = TryCast(stagehand, Motor)
                 Dim mg = TryCast(stagehand, MotorGroup)
                 Dim fx = TryCast(stagehand, Fx)

                 If mg IsNot Nothing Then
                     motorGroups.Add(New SimpleMotorGroup(mg))
                 End If
                 ' The mg Is Nothing test means an object that casts to both Motor and MotorGroup
                 ' is listed only as a group.
                 If m IsNot Nothing AndAlso mg Is Nothing Then
                     motors.Add(New SimpleMotor(m))
                 End If

                 If fx IsNot Nothing Then
                     ' Each Fx becomes four entries built from the same source object, one per
                     ' output 1 to 4, each carrying that output's name. An Fx therefore shows as
                     ' four rows in the view.
                     Dim fx_1 As New Models.SimpleFx(fx)
                     fx_1.Output = 1
                     fx_1.OutputName = fx.Output1Name
                     Dim fx_2 As New Models.SimpleFx(fx)
                     fx_2.Output = 2
                     fx_2.OutputName = fx.Output2Name
                     Dim fx_3 As New Models.SimpleFx(fx)
                     fx_3.Output = 3
                     fx_3.OutputName = fx.Output3Name
                     Dim fx_4 As New Models.SimpleFx(fx)
                     fx_4.Output = 4
                     fx_4.OutputName = fx.Output4Name
                     fxs.Add(fx_1)
                     fxs.Add(fx_2)
                     fxs.Add(fx_3)
                     fxs.Add(fx_4)
                 End If
             Next

             ' The keys motors, motorGroups and fxs are the names the index view reads the three
             ' lists by.
             Dim model = New Dictionary(Of String, Object) From {
                 {"motors", motors},
                 {"motorGroups", motorGroups},
                 {"fxs", fxs}
             }

             Return View("index", model)
         End Function

        Post("/stagehand") =
         Function(args)
             ' ParsePost returns Nothing for an empty body; otherwise a string dictionary read
             ' here through late binding. A body without a stagehandID key throws on lookup.
             Dim postdata = ParsePost(Request)
             Dim id As String
             Dim stagehandID As Guid
             If postdata Is Nothing Then
                 'No post data was supplied
                 Return JsonConvert.SerializeObject(New With {.Error = "Error", .Message = "No data was posted to the motor lookup"})
             Else
                 'Find the motor group
                 id = CStr(postdata("stagehandID"))
                 ' A malformed id throws FormatException here; this route does not catch it.
                 stagehandID = New Guid(id)
                 Dim sh = spikemarkShow.Stagehands.GetById(stagehandID)
                 If sh IsNot Nothing Then
                     ' The selection is stored on the shared pendant object only when the id
                     ' matched, so an unknown id leaves the previous selection in place. That
                     ' value is what /stagehand/status reports.
                     WebServer.Instance.Pendant.SelectedStageHand = sh.ID.ToString
                 End If

                 Dim mg As MotorGroup = TryCast(sh, MotorGroup)
                 If mg IsNot Nothing Then
                     ' The group check runs first, so an object that casts to both types is
                     ' returned in group form.
                     Return JsonConvert.SerializeObject(New SimpleMotorGroup(mg))
                 Else
                     'Is it a motor?
                     Dim m As Motor = TryCast(sh, Motor)
                     If m IsNot Nothing AndAlso mg Is Nothing Then
                         Return JsonConvert.SerializeObject(New SimpleMotor(m))
                     End If
                 End If
                 'Nothing was found
                 Return JsonConvert.SerializeObject(New With {.Error = "Error"})
             End If
         End Function

        ' Fx ids arrive with the output number appended as one trailing character after the GUID
        ' text.
        Post("/fx") = Function(args)
                          'Get the stagehand ID
                          Dim postdata = ParsePost(Request)
                          Dim id As String
                          Dim stagehandID As Guid
                          If postdata Is Nothing Then
                              'No post data was supplied
                              Return JsonConvert.SerializeObject(New With {.Error = "Error", .Message = "No data was posted to the fx lookup"})
                          Else
                              'Find the fx
                              id = CStr(postdata("stagehandID"))

                              ' The last character is split off as the output and the rest parsed
                              ' as the GUID. For example, a GUID string followed by 3 gives output
                              ' "3", and the remaining 36 characters go to New Guid.
                              Dim output As String = CStr(id.Chars(id.Length - 1))
                              id = id.Substring(0, id.Length - 1)
                              stagehandID = New Guid(id)
                              Dim sh = spikemarkShow.Stagehands.GetById(stagehandID)
                              If sh IsNot Nothing Then
                                  ' The suffix is kept when storing the selection, so the status
                                  ' route reports the fx id in the same GUID-plus-digit form the
                                  ' pendant sent.
                                  WebServer.Instance.Pendant.SelectedStageHand = sh.ID.ToString & output
                              End If

                              Dim fx As Fx = TryCast(sh, Fx)
                              If fx IsNot Nothing Then
                                  Dim simple As New Models.SimpleFx(fx)

                                  simple.Output = CInt(output)
                                  ' output is a string compared against integer cases, so "3"
                                  ' matches Case 3 and picks Output3Name. Any digit outside 1 to 4
                                  ' leaves OutputName unset while Output still holds the number.
                                  Select Case output
                                      Case 1
                                          simple.OutputName = fx.Output1Name
                                      Case 2
                                          simple.OutputName = fx.Output2Name
                                      Case 3
                                          simple.OutputName = fx.Output3Name
                                      Case 4
                                          simple.OutputName = fx.Output4Name
                                  End Select

                                  ' A non-Fx stagehand, or an id with no match, falls through to
                                  ' the generic error object below.
                                  Return JsonConvert.SerializeObject(simple)
                              End If
                              'Nothing was found
                              Return JsonConvert.SerializeObject(New With {.Error = "Error"})
                          End If
                      End Function

        ' Unlike /stagehand and /fx, this route accepts both a plain GUID and a GUID with an
        ' output digit appended. It returns whichever simple model fits the stagehand's type.
        Post("/stagehandInfo") = Function(args)
                                     'Get the stagehand ID
                                     Dim postdata = ParsePost(Request)
                                     Dim id As String
                                     Dim stagehandID As Guid
                                     If postdata Is Nothing Then
                                         'No post data was supplied
                                         Return JsonConvert.SerializeObject(New With {.Error = "Error", .Message = "No data was posted to the motor lookup"})
                                     Else
                                         'Find the motor group
                                         id = CStr(postdata("stagehandID"))
                                         ' A plain 36-character GUID parses first time. A
                                         ' 37-character id with a trailing digit raises
                                         ' FormatException and is retried with its last character
                                         ' removed.
                                         Try
                                             stagehandID = New Guid(id)
                                         Catch ex As FormatException
                                             'we have  pentant sending over wrong guid
                                             stagehandID = New Guid(id.Substring(0, id.Length - 1))
                                         End Try

                                         Dim sh = spikemarkShow.Stagehands.GetById(stagehandID)

                                         Dim mg = TryCast(sh, MotorGroup)
                                         If mg IsNot Nothing Then
                                             Return JsonConvert.SerializeObject(New SimpleMotorGroup(mg))
                                         Else
                                             'Is it a motor?
                                             Dim m As Motor = TryCast(sh, Motor)
                                             If m IsNot Nothing AndAlso mg Is Nothing Then
                                                 Return JsonConvert.SerializeObject(New SimpleMotor(m))
                                             Else
                                                 'Is it am FX ?
                                                 Dim f = TryCast(sh, Fx)
                                                 If f IsNot Nothing Then
                                                     Dim simple As New Models.SimpleFx(f)
                                                     ' The output is always taken from the last character
                                                     ' of the raw posted id. It only names an fx output
                                                     ' when the pendant sent the suffixed form.
                                                     Dim output = CStr(id.Chars(id.Length - 1))
                                                     simple.Output = CInt(output)

                                                     ' Unlike /fx, this switches on the integer Output,
                                                     ' so the same 1 to 4 mapping applies without a
                                                     ' string comparison.
                                                     Select Case simple.Output
                                                         Case 1
                                                             simple.OutputName = f.Output1Name
                                                         Case 2
                                                             simple.OutputName = f.Output2Name
                                                         Case 3
                                                             simple.OutputName = f.Output3Name
                                                         Case 4
                                                             simple.OutputName = f.Output4Name
                                                     End Select
                                                     Return JsonConvert.SerializeObject(simple)
                                                 End If
                                             End If
                                         End If
                                         'Nothing was found
                                         Return JsonConvert.SerializeObject(New With {.Error = "Error"})
                                     End If
                                 End Function

        ' Returns the members of a group as a JSON array of SimpleMotor. A missing id, or one that
        ' is not a group, yields the error object instead.
        Post("/motorgroup") =
         Function(args)
             Dim postdata = ParsePost(Request)
             Dim id As String
             Dim motorGroupID As Guid
             If postdata Is Nothing Then
                 'No post data was supplied
                 Return JsonConvert.SerializeObject(New With {.Error = "Error", .Message = "No data was posted to the group lookup"})
             Else
                 'Find the motor group
                 id = CStr(postdata("stagehandID"))
                 motorGroupID = New Guid(id)
                 ' TryCast gives Nothing both when GetById finds nothing and when it finds a
                 ' non-group stagehand, so both cases take the error branch.
                 Dim mg As MotorGroup = TryCast(spikemarkShow.Stagehands.GetById(motorGroupID), MotorGroup)
                 If mg Is Nothing Then
                     'this stagehand wasn't found in the show. Tell the pendant that so that it can reset it' id
                     Return JsonConvert.SerializeObject(New With {.Error = "Error"})
                 Else
                     'Bundle the motors and send them to the caller
                     Dim ret As New List(Of SimpleMotor)
                     ' Members are serialized in the order mg.Motors enumerates them.
                     For Each Motor As Motor In mg.Motors
                         ret.Add(New SimpleMotor(Motor))
                     Next
                     Return JsonConvert.SerializeObject(ret)
                 End If
             End If
         End Function

        ' Serializes the whole shared pendant object, including SelectedStageHand as last set by
        ' the /stagehand and /fx routes.
        MyBase.Get("/stagehand/status") = Function(args) JsonConvert.SerializeObject(WebServer.Instance.Pendant)
        MyBase.Get("/htrping") = Function(args)
                                     ' Each ping kicks the pendant's watchdog before replying, so
                                     ' the watchdog sees the pendant as active only while these
                                     ' requests keep arriving.
                                     WebServer.Instance.Pendant.Watchdog.Kick()
                                     Return JsonConvert.SerializeObject("Received")
                                 End Function

        ' Returns a fixed string that a caller can poll to confirm the module is up.
        MyBase.Get("/test/running") = Function(args) JsonConvert.SerializeObject("Running")

    End Sub

    ''' <summary>
    ''' parses a post and return a generic object containing the post data
    ''' </summary>
    ''' <param name="postData"> request to parse</param>
    ''' <returns>The parsed generic object</returns>
    Private Function ParsePost(postData As Request) As Object

        'Ok, this is a bit wacked right here. I really feel like Nancy should be parsing this up nicer than this but here we are..

        ' get the post body
        Dim requestStream = postData.Body
        ' get the size)
        Dim requestStreamLength = postData.Body.Length
        ' is there a request body?
        If requestStreamLength = 0 Then Return Nothing
        ' read the request body 
        Dim bytes(CInt(requestStreamLength - 1)) As Byte
        ' The buffer is sized to the body's Length and filled by a single Read. The text is then
        ' split on & into pairs and each pair on = into key and value. For example,
        ' stagehandID=abc&x=1 gives {stagehandID: abc, x: 1}. A pair with no = throws in
        ' ElementAt(1), a repeated key makes ToDictionary throw ArgumentException, and text after
        ' a second = in a pair is dropped.
        requestStream.Read(bytes, 0, CInt(requestStreamLength))
        ' decode into a string
        Return Encoding.Default.GetString(bytes).Split("&"c).Select(Function(s) s.Split("="c)).ToDictionary(Function(k) k.ElementAt(0), Function(v) v.ElementAt(1))

    End Function

    ''' <summary>
    ''' Returns a fixed label for the module instead of the default type name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Pendant Module"
    End Function

End Class
