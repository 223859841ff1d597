Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports NORNERIO.Standard.WebTile.Geometrie

Namespace Kacheln

    ''' <summary>
    ''' Beschreibt einen SQL-Dialekt für die Kachel-Datenbank: wie die Tabelle angelegt
    ''' bzw. geprüft wird und welche SQL-Befehle die einzelnen Arbeitsschritte tragen.
    ''' Die Befehle verwenden benannte Parameter, deren Zeichen abweicht.
    ''' </summary>
    Public NotInheritable Class SqlDialekt

        ''' <summary>
        ''' Bezeichnung des Treibers, rein zur Anzeige.
        ''' </summary>
        Public ReadOnly Property Name As String

        ''' <summary>
        ''' Abfrage, die liefert, ob die Tabelle bereits vorhanden ist.
        ''' </summary>
        Public ReadOnly Property Vorhanden As String

        ''' <summary>
        ''' Anweisungen zum Anlegen von Tabelle und Index.
        ''' </summary>
        Public ReadOnly Property Anlegen As String()

        ''' <summary>
        ''' The SQL for each step. Placeholder names must match what Fuege, FuegeDatum and FuegeBild
        ''' build: the Parameterzeichen plus x, y, zoom, type, date or tile.
        ''' </summary>
        Public ReadOnly Property Lesen As String
        Public ReadOnly Property Entfernen As String
        Public ReadOnly Property Einfuegen As String
        Public ReadOnly Property LeereDienst As String
        Public ReadOnly Property LeereAlles As String

        ''' <summary>
        ''' Zeichen, das einem Parameternamen im dialektspezifischen SQL vorangestellt wird.
        ''' </summary>
        Public ReadOnly Property Parameterzeichen As String

        ''' <summary>
        ''' Zeitstempel wird als Text gespeichert (<c>True</c>) oder als DateTime-Wert (<c>False</c>).
        ''' </summary>
        Public ReadOnly Property DatumAlsText As Boolean

        ''' <summary>
        ''' Private, so only the four shared instances below exist. FuegeBild depends on this when
        ''' it compares the dialect to SqlDialekt.Oracle by reference.
        ''' </summary>
        Private Sub New(Name As String, Vorhanden As String, Anlegen As String(), Lesen As String, Entfernen As String,
                        Einfuegen As String, LeereDienst As String, LeereAlles As String, Parameterzeichen As String,
                        DatumAlsText As Boolean)
            Me.Name = Name
            Me.Vorhanden = Vorhanden
            Me.Anlegen = Anlegen
            Me.Lesen = Lesen
            Me.Entfernen = Entfernen
            Me.Einfuegen = Einfuegen
            Me.LeereDienst = LeereDienst
            Me.LeereAlles = LeereAlles
            Me.Parameterzeichen = Parameterzeichen
            Me.DatumAlsText = DatumAlsText
        End Sub

        ''' <summary>
        ''' SQLite has no existence query. CREATE TABLE IF NOT EXISTS already accepts an existing
        ''' table. InsertDate is a TEXT column, so DatumAlsText is True.
        ''' </summary>
        Public Shared ReadOnly Sqlite As New SqlDialekt(
            Name:="SQLite",
            Vorhanden:="",
            Anlegen:={"CREATE TABLE IF NOT EXISTS GMapNETcache (" &
                      "X INTEGER NOT NULL, Y INTEGER NOT NULL, Zoom INTEGER NOT NULL, " &
                      "Type INTEGER NOT NULL, InsertDate TEXT, Tile BLOB, " &
                      "PRIMARY KEY (X, Y, Zoom, Type))"},
            Lesen:="SELECT Tile FROM GMapNETcache WHERE X=@x AND Y=@y AND Zoom=@zoom AND Type=@type",
            Entfernen:="DELETE FROM GMapNETcache WHERE X=@x AND Y=@y AND Zoom=@zoom AND Type=@type",
            Einfuegen:="INSERT INTO GMapNETcache (X, Y, Zoom, Type, InsertDate, Tile) VALUES " &
                       "(@x, @y, @zoom, @type, @date, @tile)",
            LeereDienst:="DELETE FROM GMapNETcache WHERE Type=@type",
            LeereAlles:="DELETE FROM GMapNETcache",
            Parameterzeichen:="@",
            DatumAlsText:=True)

        ''' <summary>
        ''' object_id yields NULL when the table is missing. LegeTabelleAn treats NULL as "absent"
        ''' and any id as "present".
        ''' </summary>
        Public Shared ReadOnly SqlServer As New SqlDialekt(
            Name:="SQL Server",
            Vorhanden:="SELECT object_id('GMapNETcache')",
            Anlegen:={"CREATE TABLE [GMapNETcache] ( " &
                      "[Type] [int] NOT NULL, [Zoom] [int] NOT NULL, [X] [int] NOT NULL, " &
                      "[Y] [int] NOT NULL, [Tile] [image] NOT NULL, [InsertDate] [datetime] NOT NULL, " &
                      "CONSTRAINT [PK_GMapNETcache] PRIMARY KEY CLUSTERED (Type, Zoom, X, Y))"},
            Lesen:="SELECT [Tile] FROM [GMapNETcache] WITH (NOLOCK) " &
                    "WHERE [X]=@x AND [Y]=@y AND [Zoom]=@zoom AND [Type]=@type",
            Entfernen:="DELETE FROM [GMapNETcache] WHERE [X]=@x AND [Y]=@y AND [Zoom]=@zoom AND [Type]=@type",
            Einfuegen:="INSERT INTO [GMapNETcache] ([X], [Y], [Zoom], [Type], [InsertDate], [Tile]) VALUES " &
                       "(@x, @y, @zoom, @type, @date, @tile)",
            LeereDienst:="DELETE FROM [GMapNETcache] WHERE [Type]=@type",
            LeereAlles:="DELETE FROM [GMapNETcache]",
            Parameterzeichen:="@",
            DatumAlsText:=False)

        ''' <summary>
        ''' The identifiers are quoted, so they keep their mixed case. That is why
        ''' information_schema is searched for exactly 'GMapNETcache'. If the second statement
        ''' (column storage) fails, the failure is only noted. The date column keeps just the day.
        ''' </summary>
        Public Shared ReadOnly PostgreSql As New SqlDialekt(
            Name:="PostgreSQL",
            Vorhanden:="SELECT COUNT(*) FROM information_schema.tables WHERE table_name='GMapNETcache'",
            Anlegen:={"CREATE TABLE ""GMapNETcache"" ( " &
                      """Type"" integer NOT NULL, ""Zoom"" integer NOT NULL, ""X"" integer NOT NULL, " &
                      """Y"" integer NOT NULL, ""Tile"" bytea NOT NULL, ""InsertDate"" date NOT NULL, " &
                      "CONSTRAINT PK_GMapNETcache PRIMARY KEY (""Type"", ""Zoom"", ""X"", ""Y""))",
                     "ALTER TABLE ""GMapNETcache"" ALTER COLUMN ""Tile"" SET STORAGE EXTERNAL"},
            Lesen:="SELECT ""Tile"" FROM ""GMapNETcache"" WHERE ""X""=@x AND ""Y""=@y AND ""Zoom""=@zoom AND ""Type""=@type",
            Entfernen:="DELETE FROM ""GMapNETcache"" WHERE ""X""=@x AND ""Y""=@y AND ""Zoom""=@zoom AND ""Type""=@type",
            Einfuegen:="INSERT INTO ""GMapNETcache"" (""X"", ""Y"", ""Zoom"", ""Type"", ""InsertDate"", ""Tile"") VALUES " &
                       "(@x, @y, @zoom, @type, @date, @tile)",
            LeereDienst:="DELETE FROM ""GMapNETcache"" WHERE ""Type""=@type",
            LeereAlles:="DELETE FROM ""GMapNETcache""",
            Parameterzeichen:="@",
            DatumAlsText:=False)

        ''' <summary>
        ''' Unquoted Oracle names are stored in upper case, so USER_TABLES is searched for
        ''' 'GMAPNETCACHE'. Parameters use ':' instead of '@'.
        ''' </summary>
        Public Shared ReadOnly Oracle As New SqlDialekt(
            Name:="Oracle",
            Vorhanden:="SELECT COUNT(*) FROM USER_TABLES WHERE TABLE_NAME='GMAPNETCACHE'",
            Anlegen:={"CREATE TABLE GMAPNETCACHE ( " &
                      "TYPE NUMBER(10) NOT NULL, ZOOM NUMBER(10) NOT NULL, X NUMBER(10) NOT NULL, " &
                      "Y NUMBER(10) NOT NULL, TILE BLOB NOT NULL, INSERTDATE DATE NOT NULL, " &
                      "CONSTRAINT PK_GMAPNETCACHE PRIMARY KEY (TYPE, ZOOM, X, Y))"},
            Lesen:="SELECT TILE FROM GMAPNETCACHE WHERE X=:x AND Y=:y AND ZOOM=:zoom AND TYPE=:type",
            Entfernen:="DELETE FROM GMAPNETCACHE WHERE X=:x AND Y=:y AND ZOOM=:zoom AND TYPE=:type",
            Einfuegen:="INSERT INTO GMAPNETCACHE (X, Y, ZOOM, TYPE, INSERTDATE, TILE) VALUES " &
                       "(:x, :y, :zoom, :type, :date, :tile)",
            LeereDienst:="DELETE FROM GMAPNETCACHE WHERE TYPE=:type",
            LeereAlles:="DELETE FROM GMAPNETCACHE",
            Parameterzeichen:=":",
            DatumAlsText:=False)

    End Class

    ''' <summary>
    ''' Ein Kachel-Speicher, der seine Bilder in einer SQL-Datenbank ablegt, in der Tabelle
    ''' GMapNETcache und im Dialekt des jeweiligen Systems (SQLite, SQL Server, PostgreSQL, Oracle).
    ''' <para>
    ''' Außer für SQL Server wird der Treiber nicht fest gebunden, sondern erst zur Laufzeit
    ''' gesucht (<see cref="UeberTreiber"/>). Die Verbindung wird erst beim ersten Zugriff
    ''' geöffnet; scheitert das, liefern die Zugriffe nichts, und der Grund steht in
    ''' <see cref="LetzterFehler"/>. Alle Zugriffe laufen unter einer Sperre, der Speicher
    ''' kann also aus mehreren Threads benutzt werden.
    ''' </para>
    ''' </summary>
    Public NotInheritable Class DatenbankSpeicher
        Implements IKachelSpeicher
        Implements IDisposable

        Private ReadOnly _Fabrik As Func(Of DbConnection)
        Private ReadOnly _Dialekt As SqlDialekt
        Private ReadOnly _Sperre As New Object()
        ''' <summary>
        ''' Created lazily by Bereite and disposed on failure or in Dispose. It is only used while
        ''' holding _Sperre.
        ''' </summary>
        Private _Verbindung As DbConnection
        Private _Bereit As Boolean = False ' True, wenn Verbindung offen und Tabelle vorhanden

        ''' <summary>
        ''' Die Meldung des letzten Fehlers, damit man nachlesen kann, weshalb ein Zugriff
        ''' scheiterte. Leer, solange kein Fehler aufgetreten ist.
        ''' </summary>
        Public Property LetzterFehler As String = ""

        ''' <summary>
        ''' Der SQL-Dialekt, den dieser Speicher spricht.
        ''' </summary>
        Public ReadOnly Property Dialekt As SqlDialekt
            Get
                Return _Dialekt
            End Get
        End Property

        ''' <summary>
        ''' Legt einen SQL-Kachel-Speicher an. Die Verbindung wird erst beim ersten Zugriff
        ''' geöffnet und bleibt danach offen, bis der Speicher freigegeben wird.
        ''' </summary>
        ''' <param name="Fabrik">Liefert die frische, noch ungeöffnete Verbindung zur Datenbank.</param>
        ''' <param name="Dialekt">SQL-Dialekt, den diese Datenbank spricht.</param>
        Public Sub New(Fabrik As Func(Of DbConnection), Dialekt As SqlDialekt)
            If Fabrik Is Nothing Then Throw New ArgumentNullException(NameOf(Fabrik))
            If Dialekt Is Nothing Then Throw New ArgumentNullException(NameOf(Dialekt))
            _Fabrik = Fabrik
            _Dialekt = Dialekt
        End Sub

        ''' <summary>
        ''' Auf der SQLite-Datei <c>Data.db</c> im Unterordner <c>TileDBv3</c> des gegebenen
        ''' Ordners; der Unterordner wird bei Bedarf angelegt. <c>Nothing</c>, wenn der Ordner
        ''' fehlt, sich nicht anlegen lässt oder der Treiber fehlt.
        ''' </summary>
        Public Shared Function FuerOrdner(Ordner As String) As DatenbankSpeicher
            ' Blank input yields Nothing rather than an exception, like the other factory methods.
            If String.IsNullOrWhiteSpace(Ordner) Then Return Nothing

            Dim Inneresverzeichnis As String = Path.Combine(Ordner, "TileDBv3")
            Try
                If Not Directory.Exists(Inneresverzeichnis) Then
                    Directory.CreateDirectory(Inneresverzeichnis)
                End If
            Catch
                Return Nothing
            End Try

            ' This checks again after the create attempt, so a folder that still does not exist
            ' yields Nothing.
            If Not Directory.Exists(Inneresverzeichnis) Then Return Nothing

            Dim Dateiname As String = Path.Combine(Inneresverzeichnis, "Data.db")

            Dim VerbindungsText As String = "Data Source=" & Dateiname & ";Version=3;"
            ' The assembly-qualified name is found only if that assembly can be loaded at run
            ' time.
            Return UeberTreiber(VerbindungsText, SqlDialekt.Sqlite, {"System.Data.SQLite.SQLiteConnection, System.Data.SQLite"})
        End Function

        ''' <summary>
        ''' Auf einem Microsoft-SQL-Server; der Treiber <c>Microsoft.Data.SqlClient</c> ist fest
        ''' eingebunden. Ist im Verbindungstext keine Verschlüsselung angegeben, wird sie auf
        ''' verpflichtend gesetzt.
        ''' </summary>
        Public Shared Function FuerSqlServer(Verbindungstext As String) As DatenbankSpeicher
            If String.IsNullOrWhiteSpace(Verbindungstext) Then Return Nothing

            Dim Baukasten As New Microsoft.Data.SqlClient.SqlConnectionStringBuilder(Verbindungstext)
            ' ShouldSerialize is True only when the text names Encrypt itself, so an explicit
            ' setting is left as given.
            If Not Baukasten.ShouldSerialize(NameOf(Baukasten.Encrypt)) Then
                Baukasten.Encrypt = Microsoft.Data.SqlClient.SqlConnectionEncryptOption.Mandatory
                Verbindungstext = Baukasten.ConnectionString
            End If
            ' The lambda captures the final text. Each call of the factory returns a new, unopened
            ' connection.
            Return New DatenbankSpeicher(
                Function() New Microsoft.Data.SqlClient.SqlConnection(Verbindungstext),
                SqlDialekt.SqlServer)
        End Function

        ''' <summary>
        ''' Auf einem PostgreSQL-Server; Treiber <c>Npgsql</c>.
        ''' </summary>
        Public Shared Function FuerPostgreSql(Verbindungstext As String) As DatenbankSpeicher
            Return UeberTreiber(Verbindungstext, SqlDialekt.PostgreSql, {"Npgsql.NpgsqlConnection, Npgsql"})
        End Function

        ''' <summary>
        ''' Auf einem Oracle-Server; Treiber <c>Oracle.ManagedDataAccess</c> oder <c>Oracle.DataAccess</c>.
        ''' </summary>
        Public Shared Function FuerOracle(Verbindungstext As String) As DatenbankSpeicher
            Return UeberTreiber(Verbindungstext, SqlDialekt.Oracle, {
                "Oracle.ManagedDataAccess.Client.OracleConnection, Oracle.ManagedDataAccess",
                "Oracle.DataAccess.Client.OracleConnection, Oracle.DataAccess"})
        End Function

        ''' <summary>
        ''' Sucht die erste verfügbare Verbindungs-Klasse aus der Liste, ohne das Projekt fest
        ''' an einen Treiber zu binden. <c>Nothing</c>, wenn keine gefunden wird.
        ''' </summary>
        Private Shared Function UeberTreiber(Verbindungstext As String, Dialekt As SqlDialekt, Namen As String()) As DatenbankSpeicher
            If String.IsNullOrWhiteSpace(Verbindungstext) Then Return Nothing

            For Each Name As String In Namen

                Dim Typ As Type = Nothing
                ' With throwOnError False, a missing type yields Nothing and the next name is
                ' tried. The list order is therefore the order of preference.
                Typ = Type.GetType(Name, False, False)
                If Typ Is Nothing Then Continue For
                ' This guarantees that the DirectCast in the factory cannot fail on the type.
                If Not GetType(DbConnection).IsAssignableFrom(Typ) Then Continue For

                Return New DatenbankSpeicher(
                    Function()
                        ' This runs only when Bereite calls the factory. Errors from the
                        ' constructor, such as a bad connection text, arrive wrapped in
                        ' TargetInvocationException and end up in LetzterFehler, not here.
                        Return DirectCast(Activator.CreateInstance(Typ, Verbindungstext), DbConnection)
                    End Function,
                    Dialekt)
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Öffnet die Verbindung und legt die Kacheltabelle an, falls das noch nicht geschehen
        ''' ist. Gibt zurück, ob der Speicher einsatzbereit ist.
        ''' </summary>
        Private Function Bereite() As Boolean

            ' Once ready, later calls skip the open and the table check. Only Dispose or a failure
            ' here resets this.
            If _Bereit Then Return True
            Try
                If _Verbindung Is Nothing Then _Verbindung = _Fabrik()
                If _Verbindung Is Nothing Then Return False ' die Fabrik liefert keine Verbindung

                ' The factory may return a connection that is already open; it is used as it is.
                If _Verbindung.State <> ConnectionState.Open Then
                    _Verbindung.Open()
                End If

                ' Throws only if the first Anlegen statement fails. That lands in the Catch below.
                LegeTabelleAn()

                _Bereit = True
            Catch Fehler As Exception
                ' Vermerkt wird die eigentliche Ursache, nicht die Hülle aus der Reflection.
                Dim Wirklich As Exception = Ursache(Fehler)
                LetzterFehler = Wirklich.Message
                _Bereit = False
                Try
                    ' The connection is discarded, so the next access asks the factory for a new
                    ' one. Every access after a failure retries the whole setup.
                    If _Verbindung IsNot Nothing Then _Verbindung.Dispose()
                Catch
                End Try
                _Verbindung = Nothing
            End Try

            Return _Bereit
        End Function

        ''' <summary>
        ''' Liefert die eigentliche Ursache eines Fehlers: Wird die Verbindung über Reflection
        ''' erzeugt, kommen Fehler ihres Konstruktors als <c>TargetInvocationException</c>.
        ''' </summary>
        Private Shared Function Ursache(Fehler As Exception) As Exception

            Dim Innere As Exception = Fehler
            ' Unwraps nested wrappers. It stops at the first exception that is not a wrapper, or
            ' at a wrapper with no inner exception.
            Do While TypeOf Innere Is TargetInvocationException AndAlso Innere.InnerException IsNot Nothing
                Innere = Innere.InnerException
            Loop

            Return Innere
        End Function

        ''' <summary>
        ''' Legt die Kacheltabelle an, wenn sie noch nicht besteht.
        ''' </summary>
        Private Sub LegeTabelleAn()

            ' Vorhanden()-Abfrage: Die Tabelle kann auch eine andere Anwendung schon angelegt haben.
            If _Dialekt.Vorhanden <> "" Then
                Using Befehl As DbCommand = _Verbindung.CreateCommand()
                    Befehl.CommandText = _Dialekt.Vorhanden
                    ' The scalar type differs by system: an int id, a COUNT as Long or Decimal, or
                    ' DBNull. Convert.ToDecimal accepts all of these numeric forms.
                    Dim Vorhanden As Object = Befehl.ExecuteScalar()
                    If Vorhanden IsNot Nothing AndAlso Not Convert.IsDBNull(Vorhanden) Then
                        If Convert.ToDecimal(Vorhanden) <> 0D Then
                            Return ' gibt's schon
                        End If
                    End If
                End Using
            End If

            ' Nur das Anlegen der Tabelle selbst ist zwingend; scheitert eine spätere
            ' Anweisung, wird das nur vermerkt.
            For i As Integer = 0 To _Dialekt.Anlegen.Length - 1
                Try
                    ' Each statement runs in its own command, so one statement failing does not
                    ' affect the next.
                    Using Befehl As DbCommand = _Verbindung.CreateCommand()
                        Befehl.CommandText = _Dialekt.Anlegen(i)
                        Befehl.ExecuteNonQuery()
                    End Using
                Catch Fehler As Exception
                    ' A bare Throw keeps the original exception for the Catch in Bereite.
                    If i = 0 Then Throw ' ohne Tabelle geht nichts
                    LetzterFehler = Fehler.Message
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Liest das Bild einer Kachel. <c>Nothing</c>, wenn es fehlt, leer ist oder der
        ''' Speicher nicht bereit ist.
        ''' </summary>
        Public Function Lies(Dienst As Guid, Kachel As KachelPunkt, Zoom As Integer) As Byte() Implements IKachelSpeicher.Lies
            SyncLock _Sperre ' die Verbindung wird von allen Zugriffen geteilt
                If Not Bereite() Then Return Nothing
                Try
                    Using Befehl As DbCommand = _Verbindung.CreateCommand()
                        Befehl.CommandText = _Dialekt.Lesen
                        ' A coordinate outside the Int32 range makes CInt throw. The Catch below
                        ' turns that into Nothing.
                        Fuege(Befehl, "x", CInt(Kachel.X))
                        Fuege(Befehl, "y", CInt(Kachel.Y))
                        Fuege(Befehl, "zoom", Zoom)
                        ' The Type column holds the number that DienstNummer.Fuer returns for the
                        ' service, not the Guid.
                        Fuege(Befehl, "type", DienstNummer.Fuer(Dienst))
                        Dim Ergebnis As Object = Befehl.ExecuteScalar()
                        If Ergebnis Is Nothing OrElse Convert.IsDBNull(Ergebnis) Then Return Nothing
                        ' A scalar that is not a byte array counts as missing, not as an error.
                        Dim Daten As Byte() = TryCast(Ergebnis, Byte())
                        ' Empty images are treated as missing. Schreib never stores them.
                        If Daten Is Nothing OrElse Daten.Length = 0 Then Return Nothing
                        Return Daten
                    End Using
                Catch Fehler As Exception
                    LetzterFehler = Fehler.Message
                    Return Nothing
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Schreibt das Bild dieser Kachel in die Datenbank; ein altes Bild derselben Kachel
        ''' wird vorher entfernt. Das geschieht in einer Transaktion: Gelingt der Ersatz nicht,
        ''' bleibt das alte Bild erhalten.
        ''' </summary>
        Public Function Schreib(Dienst As Guid, Kachel As KachelPunkt, Zoom As Integer, Daten As Byte()) As Boolean Implements IKachelSpeicher.Schreib

            ' Rejected before the lock and before any database access. The return value is False,
            ' and LetzterFehler is not set.
            If Daten Is Nothing OrElse Daten.Length = 0 Then Return False

            SyncLock _Sperre
                If Not Bereite() Then Return False
                Dim Transaktion As DbTransaction = Nothing
                Try
                    ' Delete and insert run together because the primary key over X, Y, Zoom and
                    ' Type would reject a second row for the same tile.
                    Transaktion = _Verbindung.BeginTransaction()
                    Using Befehl As DbCommand = _Verbindung.CreateCommand()
                        ' A command on a connection with an open transaction must carry that
                        ' transaction. SqlClient refuses to run it otherwise.
                        Befehl.Transaction = Transaktion
                        Befehl.CommandText = _Dialekt.Entfernen
                        Fuege(Befehl, "x", CInt(Kachel.X))
                        Fuege(Befehl, "y", CInt(Kachel.Y))
                        Fuege(Befehl, "zoom", Zoom)
                        Fuege(Befehl, "type", DienstNummer.Fuer(Dienst))
                        Befehl.ExecuteNonQuery()
                    End Using

                    Using Befehl As DbCommand = _Verbindung.CreateCommand()
                        Befehl.Transaction = Transaktion
                        Befehl.CommandText = _Dialekt.Einfuegen
                        Fuege(Befehl, "x", CInt(Kachel.X))
                        Fuege(Befehl, "y", CInt(Kachel.Y))
                        Fuege(Befehl, "zoom", Zoom)
                        Fuege(Befehl, "type", DienstNummer.Fuer(Dienst))
                        ' Local time, converted per dialect by FuegeDatum.
                        FuegeDatum(Befehl, "date", Date.Now)
                        FuegeBild(Befehl, "tile", Daten)
                        Befehl.ExecuteNonQuery()
                    End Using

                    Transaktion.Commit()
                    Return True
                Catch Fehler As Exception
                    LetzterFehler = Fehler.Message
                    Try
                        ' A failed rollback is ignored, so LetzterFehler keeps the message of the
                        ' original error.
                        If Transaktion IsNot Nothing Then Transaktion.Rollback()
                    Catch
                    End Try
                    Return False
                Finally
                    ' Runs after Commit as well as after Rollback.
                    If Transaktion IsNot Nothing Then Transaktion.Dispose()
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Löscht die Bilder eines Dienstes oder, ohne Angabe eines Dienstes, alle Bilder.
        ''' Gibt die Zahl der gelöschten Zeilen zurück, bei einem Fehler 0.
        ''' </summary>
        Public Function Leere(Optional Dienst As Guid = Nothing) As Integer Implements IKachelSpeicher.Leere

            SyncLock _Sperre
                If Not Bereite() Then Return 0
                Try
                    Using Befehl As DbCommand = _Verbindung.CreateCommand()
                        ' For a Guid, Nothing is its default value, so calling Leere without an
                        ' argument deletes every row, across all services.
                        If Dienst = Nothing Then
                            Befehl.CommandText = _Dialekt.LeereAlles
                        Else
                            Befehl.CommandText = _Dialekt.LeereDienst
                            Fuege(Befehl, "type", DienstNummer.Fuer(Dienst))
                        End If
                        ' The driver's count of affected rows.
                        Return Befehl.ExecuteNonQuery()
                    End Using
                Catch Fehler As Exception
                    LetzterFehler = Fehler.Message
                    Return 0
                End Try
            End SyncLock
        End Function

        Private Sub Fuege(Befehl As DbCommand, Name As String, Wert As Integer)
            Dim Parameter As DbParameter = Befehl.CreateParameter()
            ' The name carries the dialect's prefix, for example "@x" for SQL Server or ":x" for
            ' Oracle, matching the placeholders in the SQL.
            Parameter.ParameterName = _Dialekt.Parameterzeichen & Name
            Parameter.DbType = DbType.Int32
            Parameter.Value = Wert
            Befehl.Parameters.Add(Parameter)
        End Sub

        Private Sub FuegeDatum(Befehl As DbCommand, Name As String, Wert As Date)
            Dim Parameter As DbParameter = Befehl.CreateParameter()
            Parameter.ParameterName = _Dialekt.Parameterzeichen & Name
            If _Dialekt.DatumAlsText Then
                Parameter.DbType = DbType.String
                ' Invariant culture keeps the separators independent of the machine's settings.
                ' The fields are fixed-width, most significant first, with a 24-hour clock, so the
                ' text sorts in time order.
                Parameter.Value = Wert.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            Else
                Parameter.DbType = DbType.DateTime
                Parameter.Value = Wert
            End If
            Befehl.Parameters.Add(Parameter)
        End Sub

        Private Sub FuegeBild(Befehl As DbCommand, Name As String, Wert As Byte())
            Dim Parameter As DbParameter = Befehl.CreateParameter()
            Parameter.ParameterName = _Dialekt.Parameterzeichen & Name
            Parameter.DbType = DbType.Binary
            Parameter.Value = Wert
            ' A reference comparison is enough because only the shared dialect instances exist.
            If _Dialekt Is SqlDialekt.Oracle Then SetzeAufBlob(Parameter) ' der Oracle-Treiber braucht den Typ Blob ausdrücklich
            Befehl.Parameters.Add(Parameter)
        End Sub

        ''' <summary>
        ''' Setzt bei einem Oracle-Parameter die Eigenschaft <c>OracleDbType</c> auf <c>Blob</c>,
        ''' über Reflection, damit kein Oracle-Treiber fest eingebunden werden muss. Fehlt die
        ''' Eigenschaft oder misslingt das Setzen, bleibt der Parameter unverändert.
        ''' </summary>
        Private Shared Sub SetzeAufBlob(Merkmal As DbParameter)
            Try
                Dim Eigenschaft As PropertyInfo = Merkmal.GetType().GetProperty("OracleDbType")
                If Eigenschaft Is Nothing Then Return
                If Not Eigenschaft.PropertyType.IsEnum Then Return
                ' Enum.Parse throws if the enum has no Blob member. The Catch then leaves the
                ' parameter as Binary.
                Eigenschaft.SetValue(Merkmal, [Enum].Parse(Eigenschaft.PropertyType, "Blob"), Nothing)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Gibt die geöffnete Verbindung frei; beim nächsten Zugriff wird sie neu geöffnet.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _Sperre
                Try
                    If _Verbindung IsNot Nothing Then _Verbindung.Dispose()
                Catch Fehler As Exception
                    LetzterFehler = Fehler.Message
                End Try
                _Verbindung = Nothing
                ' The object stays usable. The next access builds a new connection through
                ' Bereite.
                _Bereit = False
            End SyncLock
        End Sub

    End Class

End Namespace
