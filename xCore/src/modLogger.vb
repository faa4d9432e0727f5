Imports System.Collections.Concurrent
Imports System.Threading

Namespace xCore
    ''' <summary>The global logger and the queue that a background thread drains to write its lines.</summary>
    Public Module modLogger

        Public Interface ITask
            Sub DoTask()
        End Interface

        Private ReadOnly GlobalBC As New BlockingCollection(Of ITask)

        Private ReadOnly GlobalBCThread As Thread = StartGlobalBCThread()

        Public Logger As solvodexLogger = New solvodexLogger(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs", "${shortdate}.log"))

        Private Function StartGlobalBCThread() As Thread
            Dim RTN As New Thread(Sub()
                                      For Each Task In GlobalBC.GetConsumingEnumerable()
                                          Try
                                              Task.DoTask()
                                          Catch ex As Exception
                                              Console.Error.WriteLine(ex.ToString)
                                          End Try
                                      Next
                                  End Sub) With {.IsBackground = True, .Name = "modLogger"}
            RTN.Start()
            Return RTN
        End Function

        Public Sub AddToGlobalBC(Task As ITask)
            GlobalBC.Add(Task)
        End Sub

        Public Function ToNLogLevel(Level As LogLevel) As NLog.LogLevel
            Return NLog.LogLevel.FromOrdinal(Level)
        End Function

    End Module
End Namespace
