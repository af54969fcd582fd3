' Probes configured county server hosts over HTTPS and rewrites the CountyList section of a config
' file so it keeps only the hosts that answered. The constructor does all the work. It reads the
' config path and flags from the command line, tries a single county named by argument, then one
' named in a file, and finally tests every CountyList entry in parallel, ending the process with
' Environment.Exit on each path. VerifyDnsUrl serves the single-county paths one request at a
' time. TestDnsesInParallel runs TestDnsAsync under a throttle and reports to a progress form on
' its own thread through shared fields. UpdateConfigFile writes the chosen entries back.
Imports System.Threading
Imports System.Net.Http
Imports System.Collections.Concurrent
Imports System.IO

''' <summary>
''' Inherits ApplicationContext but runs no message loop here, because each constructor path that
''' does not throw ends in Environment.Exit.
''' </summary>
Class Program
    Inherits ApplicationContext

    ''' <summary>
    ''' Names accepted for a county given by argument or file, compared ignoring case. The literal
    ''' "GAL" is accepted as well, but only with exact casing. The full scan at the end does not
    ''' consult this list.
    ''' </summary>
    Private ReadOnly ValidCounties() As String = {
        "Adams",
        "Alexander",
        "Bond",
        "Boone",
        "Brown",
        "Bureau",
        "Calhoun",
        "Carroll",
        "Cass",
        "Champaign",
        "Christian",
        "Clark",
        "Clay",
        "Clinton",
        "Coles",
        "Cook",
        "Crawford",
        "Cumberland",
        "DeKalb",
        "DeWitt",
        "Douglas",
        "DuPage",
        "Edgar",
        "Edwards",
        "Effingham",
        "Fayette",
        "Ford",
        "Franklin",
        "Fulton",
        "Gallatin",
        "Greene",
        "Grundy",
        "Hamilton",
        "Hancock",
        "Hardin",
        "Henderson",
        "Henry",
        "Iroquois",
        "Jackson",
        "Jasper",
        "Jefferson",
        "Jersey",
        "Jo Daviess",
        "Johnson",
        "Kane",
        "Kankakee",
        "Kendall",
        "Knox",
        "Lake",
        "LaSalle",
        "Lawrence",
        "Lee",
        "Livingston",
        "Logan",
        "Macon",
        "Macoupin",
        "Madison",
        "Marion",
        "Marshall",
        "Mason",
        "Massac",
        "McDonough",
        "McHenry",
        "McLean",
        "Menard",
        "Mercer",
        "Monroe",
        "Montgomery",
        "Morgan",
        "Moultrie",
        "Ogle",
        "Peoria",
        "Perry",
        "Piatt",
        "Pike",
        "Pope",
        "Pulaski",
        "Putnam",
        "Randolph",
        "Richland",
        "Rock Island",
        "Saline",
        "Sangamon",
        "Schuyler",
        "Scott",
        "Shelby",
        "St. Clair",
        "Stark",
        "Stephenson",
        "Tazewell",
        "Union",
        "Vermilion",
        "Wabash",
        "Warren",
        "Washington",
        "Wayne",
        "White",
        "Whiteside",
        "Will",
        "Williamson",
        "Winnebago",
        "Woodford"
    }

    ''' <summary>
    ''' Set on the form thread inside ShowProgressForm and read from worker threads. It stays
    ''' Nothing in silent mode, which makes every progress call do nothing.
    ''' </summary>
    Private ProgressForm As frmProgressFindDns = Nothing
    Private ProgressFormThread As Thread = Nothing
    ''' <summary>
    ''' Created just before the parallel scan. Worker tasks call Cancel on this field, not on the
    ''' token they were handed, to stop the remaining probes once enough hosts answer.
    ''' </summary>
    Private CancellationTokenSource As CancellationTokenSource = Nothing

    ''' <summary>
    ''' Three sources are tried in order, and the first that yields a responding host wins: the
    ''' -county_name argument, the county named in the -county file, then every CountyList entry.
    ''' </summary>
    Sub New()
        Dim args() As String = Environment.GetCommandLineArgs()

        Dim ConfigFilePath As String = Nothing
        Dim CountiesFilePath As String = Nothing
        Dim CountyFromFile As String = Nothing
        Dim CountyNameFromArgs As String = Nothing
        Dim Silent As Boolean = False
        Dim ConfiguredFromFile As Boolean = False
        Dim ConfiguredFromConfig As Boolean = False
        Dim RespondingCounties As New List(Of KeyValuePair(Of String, String))
        Dim CountyDnsName As String

        Dim ConfigDoc As New Xml.XmlDocument

        ' args(0) is the executable path, so at least the config path must follow it. Exit code 1
        ' marks every setup failure in this constructor.
        If args.Length < 2 Then
            Environment.Exit(1)
        End If

        ConfigFilePath = args(1)

        ' Flags are read from index 2 on and compared ignoring case. A flag missing its value is
        ' skipped, and a repeated flag keeps its last value. Example: app.exe cfg.config -county
        ' c.txt -silent sets CountiesFilePath to c.txt and Silent to True.
        For i As Integer = 2 To args.Length - 1
            If args(i).ToLower = "-county" AndAlso i + 1 < args.Length Then
                CountiesFilePath = args(i + 1)
            ElseIf args(i).ToLower = "-county_name" AndAlso i + 1 < args.Length Then
                CountyNameFromArgs = args(i + 1)
            ElseIf args(i).ToLower = "-silent" Then
                Silent = True
            End If
        Next

        If Not File.Exists(ConfigFilePath) Then
            Environment.Exit(1)
        End If


        If Not String.IsNullOrEmpty(CountyNameFromArgs) Then

            ' The list check ignores case but the XPath key match below does not, so the argument
            ' must also match the key casing used in the config file.
            If ValidCounties.Contains(CountyNameFromArgs, StringComparer.OrdinalIgnoreCase) Or CountyNameFromArgs = "GAL" Then

                Try
                    ConfigDoc.Load(ConfigFilePath)

                    ' Each county may have a primary entry under its own name and a second under
                    ' the name with "1" appended, e.g. keys Cook and Cook1. Both are probed, and
                    ' every one that answers is kept.
                    Dim CountyListNode As Xml.XmlNode = ConfigDoc.SelectSingleNode(String.Format("/configuration/CountyList/add[@key='{0}']", CountyNameFromArgs))
                    Dim CountyDnsOneNode As Xml.XmlNode = ConfigDoc.SelectSingleNode(String.Format("/configuration/CountyList/add[@key='{0}1']", CountyNameFromArgs))

                    Dim CountiesToCheck As New List(Of KeyValuePair(Of String, String))
                    If CountyListNode IsNot Nothing Then
                        CountyDnsName = CountyListNode.Attributes("value")?.Value
                        If Not String.IsNullOrWhiteSpace(CountyDnsName) Then
                            CountiesToCheck.Add(New KeyValuePair(Of String, String)(CountyNameFromArgs, CountyDnsName))
                        End If
                    End If

                    If CountyDnsOneNode IsNot Nothing Then
                        CountyDnsName = CountyDnsOneNode.Attributes("value")?.Value
                        If Not String.IsNullOrWhiteSpace(CountyDnsName) Then
                            CountiesToCheck.Add(New KeyValuePair(Of String, String)(CountyNameFromArgs & "1", CountyDnsName))
                        End If
                    End If

                    'Check if first county value was read in or both values
                    If CountiesToCheck.Count > 0 Then

                        ' Probes run one after another, each blocking for up to the five-second
                        ' client timeout.
                        For Each CountyEntry In CountiesToCheck
                            If VerifyDnsUrl(CountyEntry.Value) Then
                                RespondingCounties.Add(CountyEntry)
                            End If
                        Next

                        If RespondingCounties.Count > 0 Then ConfiguredFromConfig = True

                    End If

                Catch ex As Exception
                    ' Ignore errors and allow the remaining methods to be tried
                End Try

            End If

            ' Only true if at least one entry answered. Otherwise control falls through to the
            ' file-based and full-scan paths with RespondingCounties still empty.
            If ConfiguredFromConfig Then
                UpdateConfigFile(ConfigFilePath, RespondingCounties)
                Environment.Exit(0)
            End If

        End If

        If Not String.IsNullOrEmpty(CountiesFilePath) Then

            If File.Exists(CountiesFilePath) Then
                Try
                    ' The file's whole trimmed text is taken as one county name, so a file holding
                    ' several lines fails the list check.
                    CountyFromFile = File.ReadAllText(CountiesFilePath).Trim()

                    If ValidCounties.Contains(CountyFromFile, StringComparer.OrdinalIgnoreCase) Or CountyFromFile = "GAL" Then

                        ConfigDoc.Load(ConfigFilePath)

                        Dim CountyListNode As Xml.XmlNode = ConfigDoc.SelectSingleNode(String.Format("/configuration/CountyList/add[@key='{0}']", CountyFromFile))
                        Dim CountyDnsOneNode As Xml.XmlNode = ConfigDoc.SelectSingleNode(String.Format("/configuration/CountyList/add[@key='{0}1']", CountyFromFile))

                        Dim CountiesToCheck As New List(Of KeyValuePair(Of String, String))
                        If CountyListNode IsNot Nothing Then
                            CountyDnsName = CountyListNode.Attributes("value")?.Value
                            If Not String.IsNullOrWhiteSpace(CountyDnsName) Then
                                CountiesToCheck.Add(New KeyValuePair(Of String, String)(CountyFromFile, CountyDnsName))
                            End If
                        End If

                        If CountyDnsOneNode IsNot Nothing Then
                            CountyDnsName = CountyDnsOneNode.Attributes("value")?.Value
                            If Not String.IsNullOrWhiteSpace(CountyDnsName) Then
                                CountiesToCheck.Add(New KeyValuePair(Of String, String)(CountyFromFile & "1", CountyDnsName))
                            End If
                        End If

                        'Check if first county value was read in or both values
                        If CountiesToCheck.Count > 0 Then

                            For Each CountyEntry In CountiesToCheck
                                If VerifyDnsUrl(CountyEntry.Value) Then
                                    RespondingCounties.Add(CountyEntry)
                                End If
                            Next

                            If RespondingCounties.Count > 0 Then ConfiguredFromFile = True

                        End If
                    End If
                    ' The county file is deleted after one attempt, whether or not its name was
                    ' valid or answered, so it drives only a single run. An exception before this
                    ' line leaves the file in place.
                    File.Delete(CountiesFilePath)
                Catch ex As Exception
                    ' Ignore errors and allow the remaining methods to be tried
                End Try
            End If

            If ConfiguredFromFile Then
                UpdateConfigFile(ConfigFilePath, RespondingCounties)
                Environment.Exit(0)
            End If

        End If

        ' A fresh document is loaded for the full scan. A load failure here is not caught and ends
        ' the constructor with an exception.
        ConfigDoc = New Xml.XmlDocument
        ConfigDoc.Load(ConfigFilePath)
        Dim CountyListConfig As Xml.XmlNodeList = ConfigDoc.SelectNodes("/configuration/CountyList/add")

        ' An absent or empty CountyList ends with code 1, as does a list whose values are all
        ' blank below.
        If CountyListConfig Is Nothing OrElse CountyListConfig.Count = 0 Then
            ' No CountyList section found
            Environment.Exit(1)
        End If

        Dim CountiesToTest As New List(Of KeyValuePair(Of String, String))
        Dim CountyName As String

        ' Every add entry is queued, including GAL and the "1" variants. Entries with blank values
        ' are dropped.
        For Each entry As Xml.XmlNode In CountyListConfig
            CountyName = entry.Attributes("key").Value
            CountyDnsName = entry.Attributes("value").Value

            If Not String.IsNullOrWhiteSpace(CountyDnsName) Then
                CountiesToTest.Add(New KeyValuePair(Of String, String)(CountyName, CountyDnsName))
            End If
        Next

        If CountiesToTest.Count = 0 Then
            'No county configurations available
            Environment.Exit(1)
        End If


        ' The form's maximum equals the number of probes, since each task that runs reports one
        ' step.
        If Not Silent Then
            ShowProgressForm(CountiesToTest.Count)
        End If

        CancellationTokenSource = New CancellationTokenSource()

        ' Blocks until all probe tasks have finished or been cancelled.
        RespondingCounties = TestDnsesInParallel(CountiesToTest, CancellationTokenSource.Token)

        CloseProgressForm()

        ' When no host responds, the process exits with code 0 and leaves the config file
        ' unchanged.
        If RespondingCounties.Count = 0 Then
            'No responding county DNS URLs found
            Environment.Exit(0)
        End If

        UpdateConfigFile(ConfigFilePath, RespondingCounties)

        Environment.Exit(0)

    End Sub

    ''' <summary>
    ''' Synchronous probe used by the single-county paths. Success means a 2xx status from the
    ''' update service on port 8443 within five seconds. Any exception, including a timeout or TLS
    ''' failure, gives False.
    ''' </summary>
    Private Function VerifyDnsUrl(dnsValue As String) As Boolean
        Dim TestUrl As String = $"https://{dnsValue}:8443/updateService?command=getMessagesAddressedTo&addressedTo=AddressNotAvailable"

        Try
            Using Client As New HttpClient()
                Client.Timeout = TimeSpan.FromSeconds(5)
                Return Client.GetAsync(TestUrl).Result.IsSuccessStatusCode
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Probes hosts with at most 30 requests in flight and stops early once GAL answers or two
    ''' hosts answer. Example: with Cook, Cook1, Lake and GAL queued, if Cook and Lake answer first
    ''' the count reaches 2, Cancel stops the rest, and both are returned. If GAL answers, only GAL
    ''' is returned even when others answered too.
    ''' </summary>
    Private Function TestDnsesInParallel(countiesToTest As List(Of KeyValuePair(Of String, String)), cancellationToken As CancellationToken) As List(Of KeyValuePair(Of String, String))
        Dim semaphore As New SemaphoreSlim(30, 30)

        ' ConcurrentBag lets tasks add results without a lock. Its order is unspecified, so which
        ' two entries Take(2) returns depends on timing.
        Dim RespondingDnsValues As New ConcurrentBag(Of KeyValuePair(Of String, String))()
        Dim tasks As New List(Of Task)()
        Dim GalResponded As Boolean = False
        Dim TestExitLock As New Object()

        For Each countyEntry In countiesToTest

            If cancellationToken.IsCancellationRequested Then
                Exit For
            End If

            Dim CurrentEntry = countyEntry
            Dim task As Task =
                Task.Run(
                    Async Function()
                        Try
                            Await semaphore.WaitAsync(cancellationToken)
                            Try

                                ' Checked under the lock, so a task that gets a semaphore slot
                                ' after the stop condition is met skips its request but still
                                ' counts one progress step.
                                SyncLock TestExitLock

                                    If GalResponded OrElse RespondingDnsValues.Count >= 2 Then
                                        ' Already have sufficient results -> skip this test

                                        UpdateProgressForm(1)
                                        ' Leaving here still runs the Finally of the enclosing
                                        ' Try, releasing the semaphore slot.
                                        Exit Function

                                    End If

                                End SyncLock

                                Dim IsResponding As Boolean = Await TestDnsAsync(CurrentEntry.Value, cancellationToken)
                                If IsResponding Then
                                    RespondingDnsValues.Add(CurrentEntry)

                                    ' A GAL response is sufficient alone, so the flag is set and
                                    ' all remaining work is cancelled.
                                    If CurrentEntry.Key = "GAL" Then
                                        SyncLock TestExitLock
                                            GalResponded = True
                                        End SyncLock

                                        CancellationTokenSource.Cancel()
                                    ElseIf RespondingDnsValues.Count >= 2 Then
                                        SyncLock TestExitLock
                                            ' The count is re-read under the lock before
                                            ' cancelling. Cancelling more than once has no further
                                            ' effect.
                                            If RespondingDnsValues.Count >= 2 Then
                                                CancellationTokenSource.Cancel()
                                            End If
                                        End SyncLock
                                    End If
                                End If

                                UpdateProgressForm(1)

                            Catch ex As OperationCanceledException
                                ' Operation was canceled - no need for additional handling

                                UpdateProgressForm(1)

                            Catch ex As Exception

                                UpdateProgressForm(1)

                            Finally
                                ' Reached only after WaitAsync succeeded. A cancelled wait jumps
                                ' to the outer Catch, which must not release a slot it never took.
                                semaphore.Release()  ' Release semaphore slot
                            End Try

                        Catch ex As OperationCanceledException
                            ' The operation was canceled - no need to touch the semaphore
                            UpdateProgressForm(1)

                        End Try
                    End Function, cancellationToken)

            ' Because the token is passed to Task.Run, tasks not yet started when Cancel fires
            ' never run their body and report no progress. CloseProgressForm fills the bar
            ' instead.
            tasks.Add(task)
        Next

        Try
            ' WaitAll raises AggregateException when any task ended cancelled. It is swallowed so
            ' the results collected so far are still returned.
            Task.WaitAll(tasks.ToArray())  ' Wait for all tasks to complete
        Catch ex As AggregateException
            ' Handle cancellation-related exceptions that escape
        End Try

        ' Return the DNS values that responded successfully
        Dim RespondingCounties As List(Of KeyValuePair(Of String, String)) = New List(Of KeyValuePair(Of String, String))(RespondingDnsValues)

        ' GAL takes priority, so other responders are dropped when it answered.
        If GalResponded Then
            Return RespondingCounties.Where(Function(c) c.Key = "GAL").ToList()
        Else
            ' Otherwise at most two responders are kept. With a single responder, the list has one
            ' entry.
            Return RespondingCounties.Take(2).ToList()
        End If

    End Function

    ''' <summary>
    ''' Async counterpart of VerifyDnsUrl with the same URL and timeout, also honouring the shared
    ''' token. Every failure, cancellation included, yields False, so one host cannot fault the
    ''' batch.
    ''' </summary>
    Private Async Function TestDnsAsync(dnsValue As String, cancellationToken As CancellationToken) As Task(Of Boolean)
        Dim TestUrl As String = $"https://{dnsValue}:8443/updateService?command=getMessagesAddressedTo&addressedTo=AddressNotAvailable"

        Try
            Using Client As New HttpClient()
                Client.Timeout = TimeSpan.FromSeconds(5)
                Dim Response As HttpResponseMessage = Await Client.GetAsync(TestUrl, cancellationToken)
                Return Response.IsSuccessStatusCode
            End Using
        Catch ex As OperationCanceledException
            Return False
        Catch ex As HttpRequestException
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ShowDialog blocks its thread with its own message loop. The form therefore runs on a
    ''' separate STA thread, as Windows Forms requires, while the constructor continues with the
    ''' scan.
    ''' </summary>
    Private Sub ShowProgressForm(maxValue As Integer)

        ProgressFormThread = New Thread(Sub()
                                            ProgressForm = New frmProgressFindDns(maxValue)
                                            ProgressForm.ShowDialog()
                                        End Sub)

        ProgressFormThread.SetApartmentState(ApartmentState.STA)
        ProgressFormThread.Start()

        ' Until the new thread assigns ProgressForm, UpdateProgressForm does nothing and early
        ' steps are lost. The sleep narrows that window.
        Thread.Sleep(200) ' Pause briefly to ensure the form is ready to get progress

    End Sub

    ''' <summary>
    ''' Called from many worker threads. Invoke marshals the step onto the form's thread and waits
    ''' for it. Any failure, such as a form already closed, is ignored so progress reporting never
    ''' breaks a probe.
    ''' </summary>
    Private Sub UpdateProgressForm(value As Integer)
        If ProgressForm IsNot Nothing Then
            Try
                If ProgressForm.InvokeRequired Then
                    ProgressForm.Invoke(Sub()
                                            ProgressForm.AddProgress(value)
                                        End Sub)
                Else
                    ProgressForm.AddProgress(value)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds MaximumProgress so the bar reaches its end even when cancelled tasks reported nothing.
    ''' It then waits up to two seconds for the form thread to end before the caller exits the
    ''' process.
    ''' </summary>
    Private Sub CloseProgressForm()
        If ProgressForm IsNot Nothing Then
            Try

                If ProgressForm.InvokeRequired Then
                    ProgressForm.Invoke(
                        Sub()
                            ' Directly set progress to 100%
                            ProgressForm.AddProgress(ProgressForm.MaximumProgress) ' Increment progress to 100%
                        End Sub)
                Else
                    ' Directly set progress to 100%
                    ProgressForm.AddProgress(ProgressForm.MaximumProgress) ' Increment progress to 100%
                End If

                If ProgressFormThread IsNot Nothing AndAlso
                ProgressFormThread.IsAlive Then
                    ProgressFormThread.Join(2000)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rewrites CountyList to hold only the given entries, which narrows what later full scans will
    ''' probe. Example: if only Cook and Cook1 answered, CountyList ends with exactly those two add
    ''' elements.
    ''' </summary>
    Private Sub UpdateConfigFile(ConfigFilePath As String, RespondingCounties As List(Of KeyValuePair(Of String, String)))
        Dim ConfigDoc As New Xml.XmlDocument
        ConfigDoc.PreserveWhitespace = False

        ' Load the existing App.config file
        ConfigDoc.Load(ConfigFilePath)

        ' Access the root <configuration> node
        Dim RootNode As Xml.XmlNode = ConfigDoc.SelectSingleNode("/configuration")
        If RootNode Is Nothing Then
            Environment.Exit(1)
        End If

        ' Ensure <configSections> node exists
        Dim ConfigSectionsNode As Xml.XmlNode = ConfigDoc.SelectSingleNode("/configuration/configSections")
        ' The .NET configuration system requires configSections to be the first child of
        ' configuration, hence the insert at the front.
        If ConfigSectionsNode Is Nothing Then
            ConfigSectionsNode = ConfigDoc.CreateElement("configSections")

            ' Move configSections to the top of the <configuration> node
            If RootNode.FirstChild IsNot Nothing Then
                RootNode.InsertBefore(ConfigSectionsNode, RootNode.FirstChild)
            Else
                RootNode.AppendChild(ConfigSectionsNode) ' No child elements exist, append normally
            End If
        End If

        ' Ensure <section name="CountyList" ... /> exists inside <configSections>
        Dim SectionNode As Xml.XmlElement = ConfigSectionsNode.SelectSingleNode("section[@name='CountyList']")
        ' Declares CountyList as a NameValueSectionHandler section so it can be read as key/value
        ' pairs through the configuration API.
        If SectionNode Is Nothing Then
            SectionNode = ConfigDoc.CreateElement("section")
            SectionNode.SetAttribute("name", "CountyList")
            SectionNode.SetAttribute("type", "System.Configuration.NameValueSectionHandler")
            ConfigSectionsNode.AppendChild(SectionNode)
        End If

        ' Access/Replace the <CountyList> node
        Dim CountyListNode As Xml.XmlNode = ConfigDoc.SelectSingleNode("/configuration/CountyList")
        ' A missing CountyList section exits with code 1 and writes nothing.
        If CountyListNode Is Nothing Then
            Environment.Exit(1)
        End If

        ' Clear existing entries in <CountyList>
        CountyListNode.RemoveAll()

        ' Add new entries
        For Each entry In RespondingCounties
            ' RemoveAll above also drops any attributes on CountyList, not only its add children.
            ' New entries are appended in the order given.
            Dim ConfigItem As Xml.XmlElement = ConfigDoc.CreateElement("add")
            ConfigItem.SetAttribute("key", entry.Key)
            ConfigItem.SetAttribute("value", entry.Value)
            CountyListNode.AppendChild(ConfigItem)
        Next

        ' Indented output replaces the original layout, since whitespace was not preserved on
        ' load. The file is overwritten in place.
        Dim settings As New Xml.XmlWriterSettings
        settings.Indent = True ' Enable indentation
        settings.IndentChars = ControlChars.Tab ' Use consistent tab characters
        settings.OmitXmlDeclaration = False ' Keep the XML declaration
        settings.Encoding = System.Text.Encoding.UTF8

        ' Create an XmlWriter and pass the settings
        Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(ConfigFilePath, settings)
            ' Saving through this writer is what applies the tab indentation, UTF-8 encoding and
            ' XML declaration set above.
            ConfigDoc.Save(writer) ' Write the configuration to the file
        End Using

    End Sub
End Class
