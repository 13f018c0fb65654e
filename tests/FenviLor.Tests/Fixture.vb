''' <summary>
''' Signs the program in once per test run through its own start (Common.Start), on server data that
''' the tests write: user anna (extension 201), ben (202) and carla (203, policy Basic), a few
''' directory contacts, two finished calls and one message thread. The settings file lives under the
''' XDG_CONFIG_HOME that tests/run points at a fresh folder.
''' </summary>
Public Module Fixture

  Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "fenvilor-tests-" & Guid.NewGuid().ToString("N"))
  Public ReadOnly DropFolder As String = IO.Path.Combine(Folder, "Drop")
  Private m_Started As Boolean

  Private Const Rows As String =
    "<Server><Name>Test</Name><Language>en</Language><Policy>Basic</Policy><RecordingPath>Recordings</RecordingPath><FilenameFormat>%1T %2T - %3 - %4</FilenameFormat></Server>" &
    "<POLICY><Id>1</Id><Name>Standard</Name><Control>1</Control><Pickup>1</Pickup><Messaging>1</Messaging><Forward>1</Forward><OtherHistory>1</OtherHistory><CustomPresence>1</CustomPresence></POLICY>" &
    "<POLICY><Id>2</Id><Name>Basic</Name><Control>1</Control><Messaging>1</Messaging></POLICY>" &
    "<USER><Id>1</Id><ShortName>anna</ShortName><Password>anna1</Password><Name>Anna Berg</Name><Department>Sales</Department><CurrentTel>201</CurrentTel><Policy>Standard</Policy><Language>en</Language><State>ONHOOK</State><UserState>AVAILABLE</UserState><DndState>OFF</DndState><ForwardState>OFF</ForwardState></USER>" &
    "<USER><Id>2</Id><ShortName>ben</ShortName><Password>ben1</Password><Name>Ben Carter</Name><Department>Sales</Department><CurrentTel>202</CurrentTel><Policy>Standard</Policy><Language>en</Language><State>ONHOOK</State><UserState>AVAILABLE</UserState><DndState>OFF</DndState><ForwardState>OFF</ForwardState></USER>" &
    "<USER><Id>3</Id><ShortName>carla</ShortName><Password>carla1</Password><Name>Carla Diaz</Name><Department></Department><CurrentTel>203</CurrentTel><Policy>Basic</Policy><Language>en</Language><State>ONHOOK</State><UserState>AWAY</UserState><DndState>OFF</DndState><ForwardState>OFF</ForwardState></USER>" &
    "<DEVICE><Id>101</Id><ShortName>201</ShortName><Name>Anna Berg</Name><Department>Sales</Department><ClassType>DE</ClassType><CurrentTel>201</CurrentTel><UserId>1</UserId><State>ONHOOK</State><UserState>AVAILABLE</UserState><DndState>OFF</DndState><ForwardState>OFF</ForwardState></DEVICE>" &
    "<DEVICE><Id>102</Id><ShortName>202</ShortName><Name>Ben Carter</Name><Department>Sales</Department><ClassType>DE</ClassType><CurrentTel>202</CurrentTel><UserId>2</UserId><State>ONHOOK</State><UserState>AVAILABLE</UserState><DndState>OFF</DndState><ForwardState>OFF</ForwardState></DEVICE>" &
    "<DEVICE><Id>103</Id><ShortName>203</ShortName><Name>Carla Diaz</Name><Department></Department><ClassType>DE</ClassType><CurrentTel>203</CurrentTel><UserId>3</UserId><State>ONHOOK</State><UserState>AWAY</UserState><DndState>OFF</DndState><ForwardState>OFF</ForwardState></DEVICE>" &
    "<TRANSLATION><Id>1</Id><Language>de</Language><Word>Recent</Word><Text>Zuletzt</Text></TRANSLATION>" &
    "<COMPANY><Id>1</Id><DisplayName>Acme Tools Ltd</DisplayName><Telephone><Work>01632960001</Work></Telephone><Email>info@acme.example</Email></COMPANY>" &
    "<COMPANY><Id>2</Id><DisplayName>Baker, Tom</DisplayName><Telephone><Work>01632960002</Work><Mobile>07700900302</Mobile></Telephone></COMPANY>" &
    "<COMPANY><Id>3</Id><DisplayName>Blue Harbour Hotel</DisplayName><Telephone><Work>01632960003</Work></Telephone></COMPANY>" &
    "<CONNECTIONHISTORY><Id>1</Id><CallHistoryId>1001</CallHistoryId><UserId>1</UserId><DeviceId>101</DeviceId><Start>2024-06-03 09:12:05</Start><Direction>I</Direction><DurationTotal>125</DurationTotal><ContactTel>201</ContactTel><Contact><Name>Anna Berg</Name><Tel>201</Tel></Contact><CallerContact><Name>Acme Tools Ltd</Name><Tel>01632960001</Tel></CallerContact><CalledContact><Name>Anna Berg</Name><Tel>201</Tel></CalledContact><CallHistory><Start>2024-06-03 09:12:05</Start><Direction>I</Direction><DurationTotal>125</DurationTotal><CallerTel>01632960001</CallerTel><CalledTel>201</CalledTel><Missed>0</Missed><External>1</External></CallHistory></CONNECTIONHISTORY>" &
    "<CONNECTIONHISTORY><Id>2</Id><CallHistoryId>1002</CallHistoryId><UserId>1</UserId><DeviceId>101</DeviceId><Start>2024-06-04 11:40:30</Start><Direction>N</Direction><DurationTotal>60</DurationTotal><ContactTel>201</ContactTel><Contact><Name>Anna Berg</Name><Tel>201</Tel></Contact><CallerContact><Name>Anna Berg</Name><Tel>201</Tel></CallerContact><CalledContact><Name>Ben Carter</Name><Tel>202</Tel></CalledContact><CallHistory><Start>2024-06-04 11:40:30</Start><Direction>N</Direction><DurationTotal>60</DurationTotal><CallerTel>201</CallerTel><CalledTel>202</CalledTel><Missed>0</Missed><External>0</External></CallHistory></CONNECTIONHISTORY>" &
    "<MESSAGE><Id>1</Id><ThreadMessageId>1</ThreadMessageId><Sent>2024-06-04 10:01:00</Sent><CreateUser><Id>2</Id><ShortName>ben</ShortName><Name>Ben Carter</Name></CreateUser><Destination>anna</Destination><Body>Can you take the Acme call?</Body><Unread>1</Unread></MESSAGE>"

  ''' <summary>Writes the data and starts the program once (signed in as anna on extension 201).</summary>
  Public Sub SignIn()
    If m_Started Then Return
    m_Started = True
    IO.Directory.CreateDirectory(DropFolder)
    Dim sData As String = IO.Path.Combine(Folder, "Data.xml")
    IO.File.WriteAllText(sData, "<Data>" & Rows & "</Data>")
    Common.SaveSetting("Machine\DataFile", sData)
    Common.SaveSetting("User\Username", "anna")
    Common.SaveSetting("User\Password", "anna1")
    Common.SaveSetting("Machine\Devices\MainDevice\DropFolder", DropFolder)
    Assert.True(Common.Start(), "the program did not start")
    ' Mono's clean-up of the tray (its icon once a balloon was shown) and of the menus' text boxes
    ' can hang or fail at the end of the run when left to the finalizers of the unloading domain.
    AddHandler AppDomain.CurrentDomain.DomainUnload, Sub(s, e)
                                                       gTrayMenu.Dispose()
                                                       GC.Collect()
                                                       GC.WaitForPendingFinalizers()
                                                     End Sub
  End Sub

  ''' <summary>Lets the program's queued UI work (BeginInvoke, timers) run for a while.</summary>
  Public Sub Pump(Optional ByVal nMilliseconds As Integer = 200)
    Dim t As Date = Now.AddMilliseconds(nMilliseconds)
    Do While Now < t
      Application.DoEvents()
      Threading.Thread.Sleep(10)
    Loop
  End Sub

  ''' <summary>Waits, running the UI work, until fDone holds (False when it still doesn't after the time).</summary>
  Public Function WaitFor(ByVal fDone As Func(Of Boolean), Optional ByVal nMilliseconds As Integer = 5000) As Boolean
    Dim t As Date = Now.AddMilliseconds(nMilliseconds)
    Do Until fDone()
      If Now > t Then Return False
      Pump(50)
    Loop
    Return True
  End Function

  ''' <summary>The control of form f named sName (the test fails when there is none).</summary>
  Public Function Find(ByVal f As Form, ByVal sName As String) As Control
    Dim aFound() As Control = f.Controls.Find(sName, True)
    Assert.True(aFound.Length > 0, "no control " & sName)
    Return aFound(0)
  End Function

  Private Const Any As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly

  ''' <summary>A member of an object by name (a designer field, a private field or property).</summary>
  Public Function Mem(ByVal o As Object, ByVal sName As String) As Object
    Dim t As Type = o.GetType()
    Do While t IsNot Nothing
      Dim p As Reflection.PropertyInfo = t.GetProperty(sName, Any)
      If p IsNot Nothing AndAlso p.GetIndexParameters().Length = 0 Then Return p.GetValue(o, Nothing)
      Dim fi As Reflection.FieldInfo = t.GetField(sName, Any)
      If fi IsNot Nothing Then Return fi.GetValue(o)
      t = t.BaseType
    Loop
    Throw New MissingMemberException(sName)
  End Function

  ''' <summary>The control of type T in a window that the start opened; its form joins lForms
  ''' (closed after the test).</summary>
  Public Function WindowOf(Of T As Control)(ByVal lForms As List(Of Form)) As T
    For Each f As Form In Application.OpenForms
      For Each c As Control In f.Controls
        If TypeOf c Is T Then lForms.Add(f) : Return CType(c, T)
      Next
    Next
    Return Nothing
  End Function

  ''' <summary>Plays an outside event into the switch, as a file in the drop folder, and waits until
  ''' the switch has taken it.</summary>
  Public Sub Drop(ByVal sXml As String)
    Dim sFile As String = IO.Path.Combine(DropFolder, Now.ToString("HHmmssfff") & Guid.NewGuid().ToString("N") & ".xml")
    IO.File.WriteAllText(sFile & ".tmp", sXml)
    IO.File.Move(sFile & ".tmp", sFile)
    WaitFor(Function() Not IO.File.Exists(sFile))
    Pump(200)
  End Sub

  ''' <summary>Calls a method by name (handlers, protected On... methods).</summary>
  Public Sub Invoke(ByVal o As Object, ByVal sName As String, ByVal ParamArray args() As Object)
    Dim t As Type = o.GetType()
    Do While t IsNot Nothing
      For Each m As Reflection.MethodInfo In t.GetMethods(Any)
        If m.Name = sName AndAlso m.GetParameters().Length = args.Length Then m.Invoke(o, args) : Return
      Next
      t = t.BaseType
    Loop
    Throw New MissingMethodException(sName)
  End Sub

End Module

''' <summary>A branding library as a Branding*.dll beside the program would be: the texts it is given,
''' a blank image for each name that starts with ImagePrefix, every other key its default.</summary>
Public Class TestBranding
  Implements UCClient.Interfaces.IBranding
  Public Texts As New Dictionary(Of String, String)
  Public ImagePrefix As String = Chr(0)
  Public Function GetText(ByVal sName As String, ByVal sDefault As String) As String Implements UCClient.Interfaces.IBranding.GetText
    Return If(Texts.ContainsKey(sName), Texts(sName), sDefault)
  End Function
  Public Function GetImage(ByVal sName As String, ByVal vDefault As Object) As Object Implements UCClient.Interfaces.IBranding.GetImage
    Return If(sName.StartsWith(ImagePrefix), New Drawing.Bitmap(6, 6), vDefault)
  End Function
  Public Function GetInteger(ByVal sName As String, ByVal iDefault As Integer) As Integer Implements UCClient.Interfaces.IBranding.GetInteger
    Return iDefault
  End Function
  Public Function GetColor(ByVal sName As String, ByVal cDefault As System.Drawing.Color) As System.Drawing.Color Implements UCClient.Interfaces.IBranding.GetColor
    Return cDefault
  End Function
End Class
