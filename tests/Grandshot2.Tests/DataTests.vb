Imports MathFramework
Imports Grandshot2.Gaming.Creators
Imports Grandshot2.Math
Imports Grandshot2.Parallel
Imports Grandshot2.Physics

''' <summary>
''' Cars and boxes saved and loaded again, and the parallel task queue and heap.
''' </summary>
Public Class DataTests

    ''' <summary>Saves a car as a Car element, Pool naming the cars written as a reference, and loads it back.</summary>
    Private Shared Function SaveAndLoad(ByVal Pool As Dictionary(Of String, CarProps), ByVal Car As CarCreator) As CarCreator
        ' The car is written to an in-memory string, so the round trip depends only on Save and
        ' Load, and the reader gets exactly the text the writer produced.
        Dim Text As New IO.StringWriter, Writer As New Xml.XmlTextWriter(Text)
        ' The Car element wraps whatever Save writes, so the reader sees a single root. Flush runs
        ' before Text is read, so output still buffered in the XmlTextWriter reaches the
        ' StringWriter.
        Writer.WriteStartElement("Car") : Car.Save(Writer, Pool) : Writer.WriteEndElement() : Writer.Flush()
        ' Load fills an existing creator, so a fresh one is made at Vector2.Zero first. Its
        ' position must then come from the saved text, not from this starting point.
        Dim Loaded As New CarCreator(Vector2.Zero)
        ' The same Pool goes to Save and Load, so a car found in it can be written by name and
        ' resolved by that name.
        Loaded.Load(Xml.XmlReader.Create(New IO.StringReader(Text.ToString)), Pool)
        Return Loaded
    End Function

    <Fact>
    Public Sub CarAndBoxSavedUnderACommaCultureLoadAsTheyWere()
        Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE, 10.5 is written as "10,5". Any number that Save, Load or GetSaveString
        ' formats by culture then comes back as a wrong value or fails to parse.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' With an empty pool, no name can be resolved, so the Blender properties have to
            ' travel in the text itself.
            Dim Loaded = SaveAndLoad(New Dictionary(Of String, CarProps), New CarCreator(New Vector2(10.5F, 20.25F), CarProps.Blender))
            Assert.Equal(New Vector2(10.5F, 20.25F), Loaded.Position)
            ' Exact float comparisons of size, flag and velocity catch a decimal part that was
            ' lost or misread under the comma culture.
            Assert.Equal(New Vector2(13.8F, 4), Loaded.Properties.CarSize)
            Assert.True(Loaded.Properties.Inverse)
            Assert.Equal(0.2F, Loaded.Properties.MaxVel)
            Dim B As New Box(0.5F, 1.5F, 2.5F, 3.5F)
            ' The box takes the string route instead of XML, and its .5 values check that
            ' fractions survive the comma culture there too.
            Assert.Equal(B, BoxFromString(B.GetSaveString))
        Finally
            ' The culture is restored in Finally, so a failed assertion does not leave the test
            ' thread in de-DE for later tests.
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
    End Sub

    <Fact>
    Public Sub CarSavedAsAReferenceTakesEveryFieldOfThePoolCar()
        Dim Worm = CarProps.Worm
        ' Here the pool names Worm, so the car is written as a reference and comes back with
        ' whatever the pool holds under that name.
        Dim Loaded = SaveAndLoad(New Dictionary(Of String, CarProps) From {{"Worm", Worm}}, New CarCreator(Vector2.Zero, Worm)).Properties
        ' All four fields are compared in one array, so any of them left at a default when the
        ' reference is resolved fails the test.
        Assert.Equal({Worm.Center, Worm.LastCenter, Worm.Jump, Worm.Fly}, {Loaded.Center, Loaded.LastCenter, Loaded.Jump, Loaded.Fly})
    End Sub

    <Fact>
    Public Sub TasksQueuedWhileTheWorkerDequeuesAllRun()
        ' Without a lock about one round in ten loses tasks, so rounds go on for five seconds.
        Dim Watch = Stopwatch.StartNew
        While Watch.ElapsedMilliseconds < 5000
            ' Each round gets a new manager and counter. The same Task is enqueued a million
            ' times, so Done counts runs, not distinct tasks.
            Dim Manager As New SingleTaskManager, Done As Integer = 0, Work As New Task(Sub() Done += 1), Wait = Stopwatch.StartNew
            For I = 1 To 1000000
                Manager.EnqueueTask(Work)
            Next
            ' The test polls every 10 ms for at most three seconds. A lost task leaves Done short
            ' of 1000000, and the assertion below reports it.
            While Done < 1000000 AndAlso Wait.ElapsedMilliseconds < 3000
                Threading.Thread.Sleep(10)
            End While
            ' The manager is closed before the assertion, so a failing round still shuts down its
            ' worker.
            Manager.Close()
            Assert.Equal(1000000, Done)
        End While
    End Sub

    <Fact>
    Public Sub HeapFilledFromTwoThreadsAtOnceKeepsEveryItem()
        ' Without a lock about half the rounds lose items or throw, so rounds go on for three seconds.
        Dim Watch = Stopwatch.StartNew
        While Watch.ElapsedMilliseconds < 3000
            ' The Barrier for two parties holds each thread at SignalAndWait until both have
            ' arrived, so their Add calls overlap instead of running one after the other.
            Dim Heap As New ConcurrentHeap(Of Integer), Go As New Threading.Barrier(2), Failed As Exception = Nothing
            Dim Threads = {1, 2}.Select(Function(T) New Threading.Thread(Sub()
                                                                            Go.SignalAndWait()
                                                                            Try
                                                                                For I = 1 To 1000000
                                                                                    Heap.Add(T * 1000000 + I)
                                                                                Next
                                                                            Catch ex As Exception
                                                                                ' The exception is stored and checked on the test
                                                                                ' thread after Join, because an assertion inside the
                                                                                ' thread would not fail the test there.
                                                                                Failed = ex
                                                                            End Try
                                                                        End Sub)).ToArray
            For Each T In Threads : T.Start() : Next
            For Each T In Threads : T.Join() : Next
            Assert.Null(Failed)
            Assert.Equal(2000000, Heap.Count)
            ' Only the first Count slots of Items are read. 2000000 distinct values there means
            ' each Add landed in its own slot.
            Assert.Equal(2000000, Heap.Items.Take(Heap.Count).Distinct.Count)
        End While
    End Sub

End Class
