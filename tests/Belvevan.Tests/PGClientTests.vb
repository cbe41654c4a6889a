' PGClient against the PostgreSQL that test.sh starts (PG_TEST_HOST/PORT/USER/PASSWORD/DB): each
' test works on its own table.

Friend Module PG

    Friend Function Setting(name As String) As String
        ' Each setting comes from an environment variable named PG_TEST_ followed by the setting
        ' name.
        Dim value = Environment.GetEnvironmentVariable("PG_TEST_" & name)
        If String.IsNullOrEmpty(value) Then
            ' An unset or empty variable stops the test with the variable's name, rather than
            ' letting it connect with blanks.
            Throw New InvalidOperationException($"PG_TEST_{name} is not set: run the tests through test.sh, which starts PostgreSQL.")
        End If
        Return value
    End Function

    Friend Function Connect(Optional options As PGClientOptions = Nothing) As PGClient
        ' The default options turn SSL off because the test server has no TLS. PORT goes through
        ' CInt, which throws on text that is not numeric.
        Return New PGClient(Setting("HOST"), CInt(Setting("PORT")), Setting("USER"), Setting("PASSWORD"), Setting("DB"),
                            If(options, New PGClientOptions With {.UseSsl = False}))
    End Function

    ''' <summary>A client on a fresh table.</summary>
    Friend Function WithTable(table As String, columns As String) As PGClient
        Dim db = Connect()
        ' Dropping first lets a table left by an earlier run be replaced. The table name is
        ' inserted as text, so callers pass fixed names, one per test, to keep parallel tests
        ' apart.
        db.ExecuteNonQuery($"DROP TABLE IF EXISTS {table}; CREATE TABLE {table} ({columns})")
        Return db
    End Function

    Friend Function Row(ParamArray pairs As String()) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        ' Arguments are read in pairs of key then value. An odd count throws on the missing value,
        ' and a repeated key throws from Add. A value may be Nothing.
        For i = 0 To pairs.Length - 1 Step 2
            d.Add(pairs(i), pairs(i + 1))
        Next
        Return d
    End Function

End Module

Public Class Pet
    Inherits BaseModelConverter

    Public Id As Integer
    Public Name As String
    Public Note As String

    Public Overrides Sub FromDic(dic As Dictionary(Of String, String))
        Id = CInt(dic("id"))
        Name = dic("name")
        Note = dic("note")
    End Sub

    Public Overrides Function ToDic() As Dictionary(Of String, String)
        ' ToDic is the reverse of FromDic, with Id written as decimal text.
        Return Row("id", Id.ToString(), "name", Name, "note", Note)
    End Function

    Public Overrides ReadOnly Property Table As String = "t_pets"
    ''' <summary>
    ''' Names the timestamp column that ReadModelsUpdated compares against the date it is given.
    ''' </summary>
    Public Overrides ReadOnly Property LastModifiedFieldDatetimeUTC As String = "fecham"
    ''' <summary>
    ''' Fields lists the columns read into the model, in the same names FromDic looks up.
    ''' </summary>
    Public Overrides ReadOnly Property Fields As String() = {"id", "name", "note"}
End Class

Public Class InjectedPet
    Inherits Pet
    Public Overrides ReadOnly Property Table As String = "t_pets; DROP TABLE t_pets"
End Class

Public Enum PetKind
    Cat
    Dog
End Enum

''' <summary>
''' A plain class with properties, not a model converter, used to test SetValues on its own.
''' </summary>
Public Class KindedPet
    Public Property Kind As PetKind
    Public Property Age As Integer?
End Class

Public Class PGClientTests

    <Fact>
    Public Sub ConnectsByEachForm()
        Dim opts As New PGClientOptions With {.UseSsl = False}
        Dim host = Setting("HOST"), port = Setting("PORT"), user = Setting("USER"), pass = Setting("PASSWORD"), name = Setting("DB")
        ' Three ways of giving the same server: a key-value connection string, a postgres URI and
        ' separate parts. Each must reach the same user and database and report the same Port.
        Dim clients = {
            New PGClient($"Host={host};Port={port};Username={user};Password={pass};Database={name}", opts),
            New PGClient($"postgres://{user}:{pass}@{host}:{port}/{name}", opts),
            New PGClient(host, CInt(port), user, pass, name, opts)
        }
        For Each db In clients
            Using db
                Assert.Equal(user & "@" & name, db.ReadValue("SELECT current_user || '@' || current_database()"))
                Assert.Equal(CInt(port), db.Port)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub AUriThatAsksForTlsDoesNotConnectInTheClear()
        ' The test server has no TLS, so a client that asks for it cannot connect.
        Dim opts As New PGClientOptions With {.UseSsl = False}
        ' The sslmode in the URI wins over UseSsl = False, and the mixed casing shows the mode is
        ' matched without regard to case.
        For Each mode In {"verify-full", "REQUIRE"}
            Assert.ThrowsAny(Of Npgsql.NpgsqlException)(
                Function() New PGClient($"postgres://{Setting("USER")}:{Setting("PASSWORD")}@{Setting("HOST")}:{Setting("PORT")}/{Setting("DB")}?sslmode={mode}", opts))
        Next
    End Sub

    <Fact>
    Public Sub ReadsAValueAListPairsAndDictionaries()
        Using db = WithTable("t_readers", "id int primary key, name text")
            db.ExecuteNonQuery("INSERT INTO t_readers VALUES (1, 'one'), (2, 'two'), (3, 'three')")

            ' A trailing semicolon in the query is accepted.
            Assert.Equal("two", db.ReadValue("SELECT name FROM t_readers WHERE id = 2;"))
            ' No matching row gives Nothing, not an empty string.
            Assert.Null(db.ReadValue("SELECT name FROM t_readers WHERE id = 9"))
            Assert.Equal({"one", "two", "three"}, db.ReadList("SELECT name FROM t_readers ORDER BY id"))
            ' ReadKVDictionary takes the first column as key and the second as value, both as
            ' text.
            Assert.Equal(New Dictionary(Of String, String) From {{"1", "one"}, {"2", "two"}, {"3", "three"}},
                         db.ReadKVDictionary("SELECT id, name FROM t_readers"))
            Dim rows = db.ReadDictionaryList("SELECT id, name FROM t_readers ORDER BY id").ToList()
            Assert.Equal(3, rows.Count)
            Assert.Equal(Row("id", "3", "name", "three"), rows(2))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsRowsIntoModels()
        Using db = WithTable("t_models", "id int, name text, note text")
            db.ExecuteNonQuery("INSERT INTO t_models VALUES (1, 'Rex', 'good'), (2, 'Tom', NULL)")

            ' Both paths must fill the models the same way: ReadObjectList uses the model's own
            ' field list, while ReadModel takes the list explicitly.
            For Each pets In {db.ReadObjectList(Of Pet)("SELECT id, name, note FROM t_models ORDER BY id").ToList(),
                              db.ReadModel(Of Pet)({"id", "name", "note"}, "SELECT id, name, note FROM t_models ORDER BY id")}
                Assert.Equal({1, 2}, pets.Select(Function(p) p.Id))
                Assert.Equal({"Rex", "Tom"}, pets.Select(Function(p) p.Name))
                Assert.Equal({"good", Nothing}, pets.Select(Function(p) p.Note))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ReadsTheModelsUpdatedSinceADateAndRefusesABadIdentifier()
        Using db = WithTable("t_pets", "id int, name text, note text, fecham timestamp")
            db.ExecuteNonQuery("INSERT INTO t_pets VALUES (1, 'old', NULL, '2024-01-10 09:00:00'), " &
                               "(2, 'before', NULL, '2024-03-01 13:59:59'), (3, 'at', NULL, '2024-03-01 14:00:00'), " &
                               "(4, 'after', NULL, '2024-05-01 08:00:00')")

            ' The cutoff is inclusive: the row stamped exactly at the given time is returned, and
            ' the one a second earlier is not.
            Dim pets = db.ReadModelsUpdated(Of Pet)(New Date(2024, 3, 1, 14, 0, 0))
            Assert.Equal({"at", "after"}, pets.OrderBy(Function(p) p.Id).Select(Function(p) p.Name))

            Assert.Throws(Of ArgumentException)(Sub() db.ReadModelsUpdated(Of InjectedPet)(Date.MinValue))
            Assert.Equal("4", db.ReadValue("SELECT count(*) FROM t_pets"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsInBatchesOnlyInAGivenOrder()
        Using db = WithTable("t_batch", "n int primary key")
            db.ExecuteNonQuery("INSERT INTO t_batch SELECT generate_series(1, 2500)")

            ' 2500 rows read 1000 at a time give batches of 1000, 1000 and 500, in the order set
            ' by ORDER BY n DESC. The separate count query supplies the total.
            Dim batches = db.BatchReadDictionaries("batch", "SELECT count(*) FROM t_batch",
                                                   "SELECT n FROM t_batch ORDER BY n DESC", 1000).ToList()
            Assert.Equal({1000, 1000, 500}, batches.Select(Function(b) b.Count))
            Assert.Equal(Enumerable.Range(1, 2500).Reverse().Select(Function(n) n.ToString()),
                         batches.SelectMany(Function(b) b).Select(Function(r) r("n")))

            ' The same read without ORDER BY is refused with InvalidOperationException, because
            ' batching needs a stable row order.
            Assert.Throws(Of InvalidOperationException)(
                Sub() db.BatchReadDictionaries("batch", "SELECT count(*) FROM t_batch", "SELECT n FROM t_batch", 1000).ToList())
        End Using
    End Sub

    <Fact>
    Public Sub BatchProgressCountsEachRowOnce()
        Using db = WithTable("t_progress", "n int primary key")
            db.ExecuteNonQuery("INSERT INTO t_progress SELECT generate_series(1, 25)")
            For Each start In {0, 4}
                ' Reading starts at offset start with batches of 7. The position is start plus the
                ' rows processed, so after 10 rows it is start + 10.
                Dim reader = db.InitializeBatchReading("SELECT count(*) FROM t_progress", "SELECT n FROM t_progress ORDER BY n", 7, start)
                For i = 1 To 10
                    Assert.True(reader.ReadNextRow())
                Next
                Assert.Equal((10, start + 10), (reader.Stats_TotalProcessed, reader.Stats_CurrentPosition))
                While reader.ReadNextRow()
                End While
                ' At the end, processed rows are 25 − start (21 when start is 4), while the
                ' position reaches 25 of 25, giving 100 percent.
                Assert.Equal((25 - start, 100D), (reader.Stats_TotalProcessed, reader.Stats_Percentage))
            Next
        End Using
    End Sub

    <Fact>
    Public Async Function ExecuteNonQueryCountsTheRowsAffected() As Task
        Using db = WithTable("t_exec", "n int, v int")
            ' The returned count is the rows affected: 5 inserted, 3 updated (n = 3, 4, 5) and 0
            ' deleted.
            Assert.Equal(5, db.ExecuteNonQuery("INSERT INTO t_exec SELECT g, 0 FROM generate_series(1, 5) g"))
            Assert.Equal(3, Await db.ExecuteNonQueryAsync("UPDATE t_exec SET v = 1 WHERE n > 2"))
            Assert.Equal(0, db.ExecuteNonQuery("DELETE FROM t_exec WHERE n > 9"))
        End Using
    End Function

    <Fact>
    Public Sub InsertsRecordsAndIgnoresADuplicate()
        Using db = WithTable("t_insert", "id int primary key, name text, note text")
            ' The single quote in the name has to reach the table intact.
            Assert.Equal(1, db.InsertRecord("t_insert", Row("id", "1", "name", "O'Brien", "note", "n")))
            Assert.Equal(2, db.InsertRecords("t_insert", New List(Of Dictionary(Of String, String)) From {
                Row("id", "2", "name", "two", "note", Nothing), Row("id", "3", "name", "three")}))
            Assert.False(db.InsertOrIgnoreRecord("t_insert", Row("id", "1", "name", "again")))
            Assert.True(db.InsertOrIgnoreRecord("t_insert", Row("id", "4", "name", "four")))

            ' Read with False returns Data as one flat array in row order, with NULL as Nothing.
            Assert.Equal({"1", "O'Brien", "n", "2", "two", Nothing, "3", "three", Nothing, "4", "four", Nothing},
                         db.Read("SELECT id, name, note FROM t_insert ORDER BY id", False).Data)
        End Using
    End Sub

    <Fact>
    Public Sub UpdatesOnlyChangedValues()
        Using db = WithTable("t_update", "id int primary key, name text, note text")
            db.InsertRecord("t_update", Row("id", "1", "name", "a", "note", "x"))

            Assert.Equal(1, db.UpdateRecord("t_update", Row("name", "b", "note", Nothing), "id", "1"))
            ' Sending the same values again affects 0 rows. Only differing values count as
            ' changes, and Nothing matches the stored NULL.
            Assert.Equal(0, db.UpdateRecord("t_update", Row("name", "b", "note", Nothing), "id", "1"))
            ' Only the given column is compared and written; name keeps its value.
            Assert.Equal(1, db.UpdateRecord("t_update", Row("note", "y"), "id", "1"))
            Assert.Equal({"b", "y"}, db.Read("SELECT name, note FROM t_update", False).Data)
        End Using
    End Sub

    <Fact>
    Public Sub InsertsOrUpdatesByTheIdField()
        Using db = WithTable("t_upsert", "id int primary key, name text, note text")
            Assert.Equal(1, db.InsertOrUpdateRecord("t_upsert", Row("id", "1", "name", "a", "note", "x"), "id"))
            ' An existing id turns the call into an update, which still reports 1 row.
            Assert.Equal(1, db.InsertOrUpdateRecord("t_upsert", Row("id", "1", "name", "b", "note", "y"), "id"))
            ' The {"name"} list limits which columns an existing row gets updated: row 1 takes
            ' name "c" but keeps note "y", while the new row 2 is inserted whole.
            Assert.Equal(2, db.InsertOrUpdateRecords("t_upsert", New List(Of Dictionary(Of String, String)) From {
                Row("id", "1", "name", "c", "note", "z"), Row("id", "2", "name", "d", "note", "w")}, "id", {"name"}))

            Assert.Equal({"1", "c", "y", "2", "d", "w"}, db.Read("SELECT id, name, note FROM t_upsert ORDER BY id", False).Data)
        End Using
    End Sub

    <Fact>
    Public Sub SavesTextThatStartsLikeAFunctionCallAsText()
        ' Text that looks like a SQL function call must be stored as literal text by every write
        ' method.
        Dim text = "to_tsvector(x) finds words"
        Using db = WithTable("t_fts", "id int primary key, note text")
            Assert.Equal(1, db.InsertRecord("t_fts", Row("id", "1", "note", text)))
            Assert.Equal(1, db.InsertRecords("t_fts", New List(Of Dictionary(Of String, String)) From {Row("id", "2", "note", text)}))
            Assert.Equal(1, db.InsertOrUpdateRecord("t_fts", Row("id", "3", "note", text), "id"))
            Assert.Equal(1, db.UpdateRecord("t_fts", Row("note", text & "!"), "id", "1"))
            Assert.Equal({text & "!", text, text}, db.ReadList("SELECT note FROM t_fts ORDER BY id"))
        End Using
    End Sub

End Class

''' <summary>
''' DisableParallelization keeps this collection from running alongside any other test collection.
''' </summary>
<CollectionDefinition("PG role password", DisableParallelization:=True)>
Public Class PGRolePasswordCollection
End Class

' Each test gives the test role another password for a while, so the collection runs alone.
<Collection("PG role password")>
Public Class PGClientPasswordTests

    Private Shared Sub WithPassword(password As String, check As Action)
        Using db = Connect()
            ' The password is inserted into the SQL as text, so only literals without single
            ' quotes are passed here.
            db.ExecuteNonQuery($"ALTER ROLE CURRENT_USER PASSWORD '{password}'")
            Try
                check()
            Finally
                ' The Finally restores the password from PG_TEST_PASSWORD even when the check
                ' fails, so later connections by other tests still work.
                db.ExecuteNonQuery($"ALTER ROLE CURRENT_USER PASSWORD '{Setting("PASSWORD")}'")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AUriCarriesEscapedCredentialsAndAColonInThePassword()
        WithPassword("pass:w@rd",
            Sub()
                ' The @ must be percent-encoded because it ends the user part of the URI, while
                ' the colon in the password works either encoded or left as is.
                For Each pass In {"pass%3Aw%40rd", "pass:w%40rd"}
                    Using db As New PGClient($"postgres://{Setting("USER")}:{pass}@{Setting("HOST")}:{Setting("PORT")}/{Setting("DB")}",
                                             New PGClientOptions With {.UseSsl = False})
                        Assert.Equal("1", db.ReadValue("SELECT 1"))
                    End Using
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub APasswordWithASemicolonAndAnEqualsSignConnects()
        WithPassword("pass;w=rd",
            Sub()
                ' A semicolon and an equals sign are separators in a key-value connection string,
                ' so the parts constructor must pass this password through without breaking it.
                Using db As New PGClient(Setting("HOST"), CInt(Setting("PORT")), Setting("USER"), "pass;w=rd", Setting("DB"),
                                         New PGClientOptions With {.UseSsl = False})
                    Assert.Equal("1", db.ReadValue("SELECT 1"))
                End Using
            End Sub)
    End Sub

End Class

Public Class PGClientRulesTests

    <Fact>
    Public Sub SetValuesSetsAnEnumFromItsText()
        Dim pet As New KindedPet
        ' Kind is set from the enum member's name, and Age from text into a nullable integer.
        SetValues(pet, Row("Kind", "Dog", "Age", "3"))
        Assert.Equal((PetKind.Dog, CType(3, Integer?)), (pet.Kind, pet.Age))
    End Sub

    <Fact>
    Public Async Function NullsAndEscapedTextComeBackIntactOnBothReadPaths() As Task
        ' The values mix control characters, backslashes, the literal \N (the NULL marker of
        ' PostgreSQL COPY text format), an empty string next to Nothing, and quotes.
        Dim values = {"tab" & vbTab & "new" & vbLf & "line" & vbCr & "end", "C:\dir\new\table\", "\N", "", Nothing,
                      "back" & ChrW(8) & "form" & ChrW(12) & "vert" & ChrW(11), "\\", "it's ""quoted"""}
        Using db = WithTable("t_text", "id int, v text, w text")
            ' Each row also holds the next value, so a NULL shares its line with a backslash or a tab.
            db.InsertRecords("t_text", Enumerable.Range(0, values.Length).Select(
                Function(i) Row("id", i.ToString(), "v", values(i), "w", values((i + 1) Mod values.Length))).ToList())
            ' The expected array holds the same v, w pairs in id order, matching the flat row
            ' order of each read.
            Dim expected = values.SelectMany(Function(v, i) {v, values((i + 1) Mod values.Length)}).ToArray()
            Dim sql = "SELECT v, w FROM t_text ORDER BY id"

            ' All four read paths, sync and async, must return identical arrays.
            Assert.Equal(expected, db.ReadCopy(sql))
            Assert.Equal(expected, Await db.ReadCopyAsync(sql))
            Assert.Equal(expected, db.Read(sql, False).Data)
            Assert.Equal(expected, (Await db.ReadAsync(sql, False)).Data)
            ' Row 2 holds the literal \N text, which must come back as text and not as NULL. Row 4
            ' holds Nothing, which comes back as Nothing.
            Assert.Equal(values(2), Await db.ReadValueAsync("SELECT v FROM t_text WHERE id = 2"))
            Assert.Null(db.ReadValue("SELECT v FROM t_text WHERE id = 4"))
        End Using
    End Function

    <Fact>
    Public Sub RetriesADroppedConnectionButNotASqlError()
        Using db = WithTable("t_retry", "id int primary key"),
              other = Connect()
            Dim options As New PGClientOptions With {.UseSsl = False, .RetryBaseDelayMs = 800}
            Using retrying = Connect(options)
                For i = 1 To 2
                    Dim pid = retrying.ReadValue("SELECT pg_backend_pid()")
                    ' A second connection ends the retrying client's backend. The 5000 ms timeout
                    ' makes the call wait for the backend to exit and return "t".
                    Assert.Equal("t", other.ReadValue($"SELECT pg_terminate_backend({pid}, 5000)"))
                    If i = 1 Then
                        ' The next read on the retrying client reconnects and runs on a new
                        ' backend, which is why the pid differs.
                        Assert.NotEqual(pid, retrying.ReadList("SELECT pg_backend_pid()").Single())
                    Else
                        ' The second time, a write must also go through after the dropped
                        ' connection.
                        Assert.Equal(1, retrying.InsertRecord("t_retry", Row("id", "1")))
                    End If
                Next

                Dim watch = Stopwatch.StartNew()
                ' An undefined column raises PostgresException at once, without a delayed retry.
                Assert.Throws(Of Npgsql.PostgresException)(Sub() retrying.ReadList("SELECT no_such_column FROM t_retry"))
                Assert.InRange(watch.ElapsedMilliseconds, 0, 700)
            End Using
        End Using
    End Sub

End Class
