' Keeps two local SQLite databases: a system database with the OID catalogue, counter classes,
' brands and the machine, client and location tables, and a client database with counter readings
' and a version row. CreateDatabase has to run first: it creates any missing file or table, seeds
' catalogue rows only when a table is created, and then deletes readings older than a month. The
' lookups (GetDevice, GetOIDs, GetSpecificOIDs, GetClasesContadores, DeviceExists) read the system
' database, while SaveCounter, GetLastCheck and UpdateVersion work on the client database. Each
' database method except TableExists opens its own connection through GetConnectionString and
' closes it on the normal path. Values go into SQL text through SQLStr and SQLBool, and Normalize
' cleans raw text strings with HexaToString.
Imports System.Environment
Imports System.Data.SQLite

Module ModImpresiones
    ''' <summary>
    ''' Devuelve Verdadero si existe la tabla en la base elegida
    ''' </summary>
    ''' <param name="cn"></param>
    ''' <param name="tablename"></param>
    ''' <returns></returns>
    Function TableExists(ByVal cn As SQLiteConnection, ByVal tablename As String) As Boolean
        ' Works on the caller's connection and leaves it open; only the command and reader made
        ' here are closed. The result is True as soon as one matching catalogue row is read, and
        ' False otherwise.
        Dim result As Boolean = False
        Dim cmd As SQLiteCommand = cn.CreateCommand()

        cmd.CommandType = CommandType.Text
        ' sqlite_master lists every schema object, so filtering on type='table' keeps an index or
        ' view with the same name from counting. SQLStr trims the name, and SQLite's default text
        ' comparison is case-sensitive, so "Counters" would not match a table created as
        ' "counters".
        cmd.CommandText = "SELECT name FROM sqlite_master WHERE type='table' AND name=" & SQLStr(tablename)
        Dim r As SQLiteDataReader = cmd.ExecuteReader()

        If r.Read() Then
            If Not r("name") Is Nothing Then
                result = True
            End If
        End If

        r.Close()

        cmd.Dispose()
        cmd = Nothing

        Return result
    End Function

    ''' <summary>
    ''' Rutina general que controla la existencia de los archivos de bases de datos y su estructura
    ''' </summary>
    ''' <remarks></remarks>
    Sub CreateDatabase()
        ' The order is required: PurgeOldRecords deletes from the client counters table, which
        ' CreateClientDatabase has just made sure exists. Errors inside the two creation Try
        ' blocks are only logged, so the later steps still run. An exception thrown outside them
        ' skips the remaining steps and reaches the caller.
        CreateSystemDatabase()
        CreateClientDatabase()
        PurgeOldRecords()
    End Sub

    ''' <summary>
    ''' Crea estructura básica
    ''' </summary>
    ''' <remarks></remarks>
    Sub CreateSystemDatabase()
        Dim cmd As SQLiteCommand
        Dim cn As New SQLiteConnection
        Try
            'Verifica la existencia del archivo de base de datos SQLite Local Y SI NO EXISTE LO CREA
            ' Dir returns "" when no file matches the path, so an empty database file is created
            ' only when it is missing. Each table is checked separately afterwards, so a missing
            ' table is also added to an existing file.
            If Dir(My.Settings.sysDbFullPath.Trim) = "" Then
                ' Log lines use semicolon-separated fields: area, device IP or "-", action, then
                ' detail.
                WriteLog("DB;-;Crea archivo;" & My.Settings.sysDbFullPath.Trim, False)
                SQLiteConnection.CreateFile(My.Settings.sysDbFullPath.Trim)
                WriteLog("DB;-;Archivo creado correctamente;" & My.Settings.sysDbFullPath.Trim, True)
            End If

            ' The file path checked above and this connection string come from two separate
            ' settings, so both must name the same file for the existence check and the table
            ' checks to agree.
            cn.ConnectionString = GetConnectionString("System")
            cn.Open()

            ' This one command object is reused for every CREATE and seed batch below, and only
            ' its CommandText changes.
            cmd = cn.CreateCommand()
            cmd.CommandType = CommandType.Text

            'Crear tabla oidclasses con si columnas
            If Not TableExists(cn, "oidclasses") Then 'si la base no existe, la creamos
                WriteLog("DB;-;Crea tabla;System.oidclasses", True)
                ' The ids 0 to 6 seeded here are the values stored in oids.oidclass_id and
                ' selected by GetOIDs through its TipoOID argument.
                cmd.CommandText = "CREATE TABLE oidclasses (" & _
                                  "id INTEGER PRIMARY KEY NOT NULL, " & _
                                  "name TEXT NOT NULL)"
                cmd.ExecuteNonQuery()

                ' System.Data.SQLite runs each semicolon-separated statement in CommandText in
                ' turn, so one ExecuteNonQuery inserts the whole batch. Seed rows are written only
                ' right after the table is created. A table that already exists is never
                ' re-seeded, so rows added to this list never reach files that already have the
                ' table.
                cmd.CommandText = "insert into oidclasses values (0,'Obtencion de lectura de contadores');"
                cmd.CommandText &= "insert into oidclasses values (1,'Obtencion del nro de serie');"
                cmd.CommandText &= "insert into oidclasses values (2,'Obtencion del modelo');"
                cmd.CommandText &= "insert into oidclasses values (3,'Deteccion Duplex habilitado');"
                cmd.CommandText &= "insert into oidclasses values (4,'Obtencion del contador total');"
                cmd.CommandText &= "insert into oidclasses values (5,'Obtencion de cantidad de colores');"
                cmd.CommandText &= "insert into oidclasses values (6,'Obtencion del fabricante');"

                cmd.ExecuteNonQuery()
            End If

            'Crear tabla oids con si columnas
            If Not TableExists(cn, "oids") Then 'si la base no existe, la creamos
                WriteLog("DB;-;Crea tabla;System.oids", False)

                ' Orden sets the order in which GetOIDs returns the rows of one class, ascending.
                ' For class 1, the rows with Orden 1 (ids 2, 4 to 7 and 50 to 54) come first, then
                ' id 3 with Orden 2, then ids 1 and 55 with Orden 3.
                cmd.CommandText = "CREATE TABLE oids (" & _
                                  "id INTEGER PRIMARY KEY NOT NULL, " & _
                                  "oid TEXT NOT NULL, " & _
                                  "name TEXT NOT NULL, " & _
                                  "oidclass_id INT NOT NULL, " & _
                                  "Orden INT NOT NULL)"

                cmd.ExecuteNonQuery()

                'Id, Valor y Descripcion del OID
                cmd.CommandText = "insert into oids values (1,'1.3.6.1.2.1.43.5.1.1.17.1','Numero de Serie PWG',1,3);"

                'SN
                cmd.CommandText &= "insert into oids values (2,'1.3.6.1.4.1.641.2.1.2.1.6.1','Numero de Serie LEX',1,1);"
                cmd.CommandText &= "insert into oids values (3,'1.3.6.1.4.1.11.2.3.9.4.2.1.1.3.3.0','Numero de Serie HP (Puede ser Hexa)',1,2);"
                cmd.CommandText &= "insert into oids values (4,'1.3.6.1.4.1.236.11.5.1.1.1.4.0','Numero de Serie SAMSUNG',1,1);"
                cmd.CommandText &= "insert into oids values (5,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.1.0','Numero de Serie BROTHER',1,1);"
                cmd.CommandText &= "insert into oids values (6,'1.3.6.1.4.1.367.3.2.1.2.1.4.0','Numero de Serie RICOH',1,1);"
                cmd.CommandText &= "insert into oids values (7,'1.3.6.1.4.1.253.8.53.3.2.1.3.1','Numero de Serie XEROX',1,1);"

                'Cantidad de colores
                cmd.CommandText &= "insert into oids values (8,'1.3.6.1.2.1.43.10.2.1.6.1.1','Cantidad de Colores PWG',5,1);"

                'Duplex
                cmd.CommandText &= "insert into oids values (9,'1.3.6.1.2.1.43.13.4.1.9.0.1.2','Posee Duplex',3,1);"

                'Fabricante
                cmd.CommandText &= "insert into oids values (10,'1.3.6.1.2.1.43.8.2.1.14.1.1','Fabricante PWG',6,1);"

                'Modelo
                cmd.CommandText &= "insert into oids values (11,'1.3.6.1.2.1.1.1.0','Descripcion Generica',2,3);"
                cmd.CommandText &= "insert into oids values (12,'1.3.6.1.2.1.25.3.2.1.3.1','Descripcion Host',2,2);"
                cmd.CommandText &= "insert into oids values (13,'1.3.6.1.4.1.11.2.3.9.4.2.1.1.3.2.0','Modelo HP (Puede ser Hexa)',2,1);"
                cmd.CommandText &= "insert into oids values (14,'1.3.6.1.4.1.641.2.1.2.1.2.1','Modelo LEX',2,1);"
                cmd.CommandText &= "insert into oids values (15,'1.3.6.1.4.1.2435.2.4.3.2435.5.13.3.0','Modelo Brother',2,1);"
                cmd.CommandText &= "insert into oids values (16,'1.3.6.1.4.1.236.11.5.11.53.31.1.4.0','Modelo Samsung',2,1);"
                cmd.CommandText &= "insert into oids values (17,'1.3.6.1.4.1.367.3.2.1.1.1.1.0','Modelo Ricoh',2,1);"
                cmd.CommandText &= "insert into oids values (18,'1.3.6.1.4.1.253.8.53.3.2.1.2.1','Modelo Xerox',2,1);"

                'CT TOTAL
                cmd.CommandText &= "insert into oids values (19,'1.3.6.1.2.1.43.10.2.1.4.1.1','Contador Total PWG',4,1);"

                'Contadores Específicos
                cmd.CommandText &= "insert into oids values (20,'1.3.6.1.4.1.11.2.3.9.4.2.1.4.1.2.7.0','HP Contador Color',0,1);"
                cmd.CommandText &= "insert into oids values (21,'1.3.6.1.2.1.43.10.2.1.4.1.1','HP Contador Total',0,1);"
                cmd.CommandText &= "insert into oids values (22,'1.3.6.1.4.1.641.2.1.5.3.0','Contador Color Lexmark',0,1);"
                cmd.CommandText &= "insert into oids values (23,'1.3.6.1.4.1.641.2.1.5.1.0','Contador Total Lexmark',0,1);"
                cmd.CommandText &= "insert into oids values (24,'1.3.6.1.4.1.236.11.5.11.53.11.1.1.0','Samsung Color',0,1);"
                cmd.CommandText &= "insert into oids values (25,'1.3.6.1.4.1.236.11.5.11.53.11.1.2.0','Samsung Total',0,1);"
                cmd.CommandText &= "insert into oids values (26,'1.3.6.1.4.1.367.3.2.1.2.19.5.1.9.3','Ricoh 3800 Mono',0,1);"
                cmd.CommandText &= "insert into oids values (27,'1.3.6.1.4.1.367.3.2.1.2.19.5.1.9.4','Ricoh 3800 Color',0,1);"
                cmd.CommandText &= "insert into oids values (28,'1.3.6.1.4.1.367.3.2.1.2.19.5.1.9.1','Ricoh 3800 Total',0,1);"
                cmd.CommandText &= "insert into oids values (29,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.1','Aux Samsung 660_1',0,1);"
                cmd.CommandText &= "insert into oids values (30,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.2','Aux Samsung 660_2',0,1);"
                cmd.CommandText &= "insert into oids values (31,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.3','Aux Samsung 660_3',0,1);"
                cmd.CommandText &= "insert into oids values (32,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.4','Aux Samsung 660_4',0,1);"
                cmd.CommandText &= "insert into oids values (33,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.5','Aux Samsung 660_5',0,1);"
                cmd.CommandText &= "insert into oids values (34,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.6','Aux Samsung 660_6',0,1);"
                cmd.CommandText &= "insert into oids values (35,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.7','Aux Samsung 660_7',0,1);"
                cmd.CommandText &= "insert into oids values (36,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.8','Aux Samsung 660_8',0,1);"
                cmd.CommandText &= "insert into oids values (37,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.9','Aux Sam Digitalizacion',0,1);"
                cmd.CommandText &= "insert into oids values (38,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.17','Aux Sam Digitalizacion',0,1);"
                cmd.CommandText &= "insert into oids values (39,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.25','Aux Sam Digitalizacion',0,1);"
                cmd.CommandText &= "insert into oids values (40,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.33','Aux Sam Digitalizacion',0,1);"

                cmd.CommandText &= "insert into oids values (41,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.1','Aux Brother Color 1',0,1);"
                cmd.CommandText &= "insert into oids values (42,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.2','Aux Brother Color 2',0,1);"
                cmd.CommandText &= "insert into oids values (43,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.3','Aux Brother Color 3',0,1);"
                cmd.CommandText &= "insert into oids values (44,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.4','Aux Brother Color 4',0,1);"
                cmd.CommandText &= "insert into oids values (45,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.5','Aux Brother Color 5',0,1);"
                cmd.CommandText &= "insert into oids values (46,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.6','Aux Brother Color 6',0,1);"
                cmd.CommandText &= "insert into oids values (47,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.7','Aux Brother Color 7',0,1);"
                cmd.CommandText &= "insert into oids values (48,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.8','Aux Brother Color 8',0,1);"
                cmd.CommandText &= "insert into oids values (49,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.9','Aux Brother Color 9',0,1);"

                'Oids que se vinieron copiando nuevos
                cmd.CommandText &= "insert into oids values (50,'1.3.6.1.4.1.1248.1.2.2.1.1.1.5.1','Numero de Serie Seiko',1,1);"
                cmd.CommandText &= "insert into oids values (51,'1.3.6.1.4.1.1347.43.5.1.1.28.1','Numero de Serie Kyocera',1,1);"
                cmd.CommandText &= "insert into oids values (52,'1.3.6.1.4.1.2001.1.1.1.1.11.1.10.45.0','Numero de Serie Okidata',1,1);"
                cmd.CommandText &= "insert into oids values (53,'1.3.6.1.4.1.23.2.32.4.3.0','Numero de Serie Novell',1,1);"
                cmd.CommandText &= "insert into oids values (54,'1.3.6.1.4.1.367.3.2.1.6.1.1.7.1','Numero de Serie Ricoh 2',1,1);"
                cmd.CommandText &= "insert into oids values (55,'1.3.6.1.2.1.2.2.1.2','Numero de Serie Interface',1,3);"

                cmd.CommandText &= "insert into oids values (56,'1.3.6.1.4.1.11.2.3.9.4.2.1.1.3.10.0','Modelo HP 2',2,1);"
                cmd.CommandText &= "insert into oids values (57,'1.3.6.1.4.1.1347.43.5.1.1.1.1','Modelo Kyocera',2,1);"
                cmd.CommandText &= "insert into oids values (58,'1.3.6.1.4.1.2001.1.3.1.1.10.1.0','Modelo Okidata',2,1);"
                cmd.CommandText &= "insert into oids values (59,'1.3.6.1.4.1.23.2.32.4.2.0','Modelo Novell',2,1);"
                cmd.CommandText &= "insert into oids values (60,'1.3.6.1.4.1.236.11.5.1.1.1.0','Modelo Samsung 2',2,1);"
                cmd.CommandText &= "insert into oids values (61,'1.3.6.1.4.1.1602.1.1.1.1.0','Modelo Canon',2,1);"
                cmd.CommandText &= "insert into oids values (62,'1.3.6.1.4.1.367.3.2.1.7.2.2.3.0','Modelo Ricoh 2',2,1);"

                'Duplex
                cmd.CommandText &= "insert into oids values (63,'1.3.6.1.2.1.43.13.4.1.9.1.1','Duplex Media Path 1',3,2);"
                cmd.CommandText &= "insert into oids values (64,'1.3.6.1.2.1.43.13.4.1.9.1.2','Duplex Media Path 2',3,2);"
                cmd.CommandText &= "insert into oids values (65,'1.3.6.1.2.1.43.13.4.1.9.1.3','Duplex Media Path 3',3,2);"
                cmd.CommandText &= "insert into oids values (66,'1.3.6.1.2.1.43.13.4.1.9.1.4','Duplex Media Path 4',3,2);"
                cmd.CommandText &= "insert into oids values (67,'1.3.6.1.2.1.43.13.4.1.9.1.5','Duplex Media Path 5',3,2);"

                'CT Especificos
                cmd.CommandText &= "insert into oids values (68,'1.3.6.1.4.1.253.8.53.13.2.1.6.1.20.33','CNT Xerox Color',0,1);"
                cmd.CommandText &= "insert into oids values (70,'1.3.6.1.4.1.253.8.53.13.2.1.6.1.20.33','CNT Xerox Mono',0,1);"

                ' If a statement in the batch fails, the rows inserted before it stay, and the
                ' Catch ends the whole routine. Because the table now exists, the next run skips
                ' this block, so the missing seed rows are not added again.
                cmd.ExecuteNonQuery()
            End If


            'Crear tabla counterclasses con si columnas
            If Not TableExists(cn, "counterclasses") Then 'si la base no existe, la creamos
                WriteLog("DB;-;Crea tabla;System.counterclasses", False)
                ' Its ids are spaced 10 apart, and they are the kind of value GetClasesContadores
                ' reads from machine_counterclasses, GetSpecificOIDs matches in consultas and
                ' SaveCounter writes to counters.
                cmd.CommandText = "CREATE TABLE counterclasses (" & _
                                  "id INTEGER PRIMARY KEY NOT NULL, " & _
                                  "name TEXT NOT NULL)"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "insert into counterclasses values (10,'Mono');"
                cmd.CommandText &= "insert into counterclasses values (20,'Color');"
                cmd.CommandText &= "insert into counterclasses values (30,'Digitalizacion');"
                cmd.CommandText &= "insert into counterclasses values (40,'Contador total');"

                cmd.ExecuteNonQuery()
            End If


            'Crear tabla brands con si columnas
            If Not TableExists(cn, "brands") Then 'si la base no existe, la creamos
                WriteLog("DB;-;Crea tabla;System.brands", False)
                ' GetDevice reaches this table through articles.brand_id to fill Marca.
                cmd.CommandText = "CREATE TABLE brands (" & _
                                  "id INTEGER PRIMARY KEY NOT NULL, " & _
                                  "name TEXT NOT NULL)"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "insert into brands values (1,'Lexmark');"
                cmd.CommandText &= "insert into brands values (2,'Hewlett Packard');"
                cmd.CommandText &= "insert into brands values (3,'Universal');"
                cmd.CommandText &= "insert into brands values (4,'Xerox');"
                cmd.CommandText &= "insert into brands values (5,'Minolta');"
                cmd.CommandText &= "insert into brands values (6,'Epson');"
                cmd.CommandText &= "insert into brands values (7,'Brother');"
                cmd.CommandText &= "insert into brands values (8,'Ricoh');"
                cmd.CommandText &= "insert into brands values (9,'Samsung');"
                cmd.CommandText &= "insert into brands values (10,'Kodak');"

                cmd.ExecuteNonQuery()
            End If


            'Crear tabla articles con si columnas
            If Not TableExists(cn, "articles") Then 'si la base no existe, la creamos
                WriteLog("DB;-;Crea tabla;System.articles", False)

                ' No seed rows are written for articles or for any table after it, so these tables
                ' start empty.
                cmd.CommandText = "CREATE TABLE articles (" & _
                                  "id INTEGER PRIMARY KEY NOT NULL, " & _
                                  "name TEXT NOT NULL, " & _
                                  "brand_id INTEGER NOT NULL)"

                cmd.ExecuteNonQuery()
            End If


            'Crear tabla machine_counterclasses con si columnas
            If Not TableExists(cn, "machine_counterclasses") Then 'si la base no existe, la creamos
                WriteLog("DB;-;Crea tabla;System.machine_counterclasses", False)
                cmd.CommandText = "CREATE TABLE machine_counterclasses (" & _
                                  "id INTEGER PRIMARY KEY NOT NULL, " & _
                                  "machine_id INTEGER NOT NULL, " & _
                                  "counterclass_id INTEGER NOT NULL)"
                cmd.ExecuteNonQuery()
            End If


            'Crear tabla machines con si columnas
            If Not TableExists(cn, "machines") Then 'si la base no existe, la creamos
                WriteLog("DB;-;Crea tabla;System.machines", False)
                ' serialnumber is the key that DeviceExists and GetDevice search on. GetDevice
                ' maps status to Estado, and only the value 1 counts as active.
                cmd.CommandText = "CREATE TABLE machines (" & _
                                  "id INTEGER PRIMARY KEY NOT NULL, " & _
                                  "serialnumber TEXT NOT NULL, " & _
                                  "article_id INTEGER NOT NULL, " & _
                                  "client_id INTEGER NOT NULL, " & _
                                  "location_id INTEGER NOT NULL, " & _
                                  "area_id INTEGER NOT NULL, " & _
                                  "ip TEXT NOT NULL, " & _
                                  "ipmask TEXT NOT NULL, " & _
                                  "gateway TEXT NOT NULL, " & _
                                  "status TINYINT NOT NULL, " & _
                                  "fecha_mod DATETIME NOT NULL, " & _
                                  "usuario_mod TEXT NOT NULL)"
                cmd.ExecuteNonQuery()
            End If

            'Crear tabla consultas con si columnas
            If Not TableExists(cn, "consultas") Then 'si la base no existe, la creamos
                WriteLog("DB;-;Crea tabla;System.consultas", False)
                ' Each row ties an article, a duplex flag (0 or 1, as SQLBool writes it) and a
                ' counter class to one OID to read. GetSpecificOIDs copies factor into the clsOid
                ' it builds.
                cmd.CommandText = "CREATE TABLE consultas (" & _
                                  "id INTEGER PRIMARY KEY NOT NULL, " & _
                                  "article_id INTEGER NOT NULL, " & _
                                  "duplex TINYINT NOT NULL, " & _
                                  "oid_id INTEGER NOT NULL, " & _
                                  "factor INTEGER NOT NULL, " & _
                                  "counterclass_id INTEGER NOT NULL)"
                cmd.ExecuteNonQuery()
            End If

            'Crear tabla clients con si columnas
            If Not TableExists(cn, "clients") Then 'si la base no existe, la creamos
                WriteLog("DB;-;Crea tabla;System.clients", False)
                ' econgroup_id here is what GetDevice returns as the machine's idGrupoEmpresario
                ' through the clients join.
                cmd.CommandText = "CREATE TABLE clients (" & _
                                  "id INTEGER PRIMARY KEY NOT NULL, " & _
                                  "econgroup_id INTEGER NOT NULL, " & _
                                  "name TEXT NOT NULL," & _
                                  "razonsocial TEXT NOT NULL, " & _
                                  "cuit TEXT NOT NULL, " & _
                                  "status TINYINT NOT NULL," & _
                                  "date_mod DATETIME NOT NULL, " & _
                                  "user_mod TEXT NOT NULL)"

                cmd.ExecuteNonQuery()
            End If


            'Crear tabla area con si columnas
            If Not TableExists(cn, "areas") Then 'si la base no existe, la creamos
                WriteLog("DB;-;Crea tabla;System.areas", False)
                cmd.CommandText = "CREATE TABLE areas (" & _
                                  "id INTEGER PRIMARY KEY NOT NULL, " & _
                                  "location_id INTEGER NOT NULL, " & _
                                  "name TEXT NOT NULL," & _
                                  "status TINYINT NOT NULL, " & _
                                  "date_mod DATETIME NOT NULL, " & _
                                  "user_mod TEXT NOT NULL)"

                cmd.ExecuteNonQuery()
            End If

            'Crear tabla location con si columnas
            If Not TableExists(cn, "locations") Then 'si la base no existe, la creamos
                WriteLog("DB;-;Crea tabla;System.locations", False)
                cmd.CommandText = "CREATE TABLE locations (" & _
                                  "id INTEGER PRIMARY KEY NOT NULL, " & _
                                  "client_id INTEGER NOT NULL, " & _
                                  "name TEXT NOT NULL," & _
                                  "status TINYINT NOT NULL, " & _
                                  "date_mod DATETIME NOT NULL, " & _
                                  "user_mod TEXT NOT NULL)"

                cmd.ExecuteNonQuery()
            End If

            'Crear tabla econgroups con si columnas
            If Not TableExists(cn, "econgroups") Then 'si la base no existe, la creamos
                WriteLog("DB;-;Crea tabla;System.econgroups", False)
                cmd.CommandText = "CREATE TABLE econgroups (" & _
                                  "id INTEGER PRIMARY KEY NOT NULL, " & _
                                  "name TEXT NOT NULL," & _
                                  "status TINYINT NOT NULL, " & _
                                  "date_mod DATETIME NOT NULL, " & _
                                  "user_mod TEXT NOT NULL)"

                cmd.ExecuteNonQuery()
            End If


            ' The command is disposed only on the success path, because the Catch jumps past these
            ' lines.
            cmd.Dispose()
            cmd = Nothing

        Catch ex As Exception
            ' Any exception stops the remaining table checks. Tables that were already created
            ' stay in the file, and TableExists skips them on the next run, so a rerun resumes at
            ' the first missing table.
            WriteLog("DB;-;Crea archivo;Error 10: falló la creación de la base de sistema: " & ex.Message, False)
        End Try

        ' This runs after both outcomes, and Close on a connection that never opened does nothing.
        cn.Close()
        cn = Nothing

    End Sub

    ''' <summary>
    ''' Crea estructura de base de datos del cliente (básica)
    ''' </summary>
    ''' <remarks></remarks>
    Sub CreateClientDatabase()
        Dim cmd As SQLiteCommand
        Dim cn As New SQLiteConnection

        'Verifica la existencia del archivo de base de datos SQLite Local Y SI NO EXISTE LO CREA
        ' Unlike the system database, file creation here happens outside the Try, so a CreateFile
        ' failure reaches CreateDatabase instead of being logged.
        If Dir(My.Settings.clientDbFullPath.Trim) = "" Then
            WriteLog("DB;-;Crea archivo;" & My.Settings.clientDbFullPath.Trim, False)
            SQLiteConnection.CreateFile(My.Settings.clientDbFullPath.Trim)

            WriteLog("DB;-;Crea archivo;Archivo creado correctamente", False)
        End If

        Try

            cn.ConnectionString = GetConnectionString("Client")
            cn.Open()

            cmd = cn.CreateCommand()
            cmd.CommandType = CommandType.Text


            'Crear tabla counters con si columnas
            If Not TableExists(cn, "counters") Then 'si la base no existe, la creamos
                WriteLog("DB;-;Crea tabla;Client.counters", False)
                ' readdate is written by datetime('now','localtime') as text in year-month-day
                ' hour:minute:second form. That form sorts in time order, which GetLastCheck and
                ' PurgeOldRecords depend on. SaveCounter keeps at most one row per group, serial,
                ' counter class and local day.
                cmd.CommandText = "CREATE TABLE counters (" & _
                                  "id INTEGER PRIMARY KEY NOT NULL, " & _
                                  "econgroup_id INTEGER NOT NULL, " & _
                                  "client_id INTEGER NOT NULL, " & _
                                  "serialnumber TEXT NOT NULL, " & _
                                  "readdate DATETIME NOT NULL, " & _
                                  "counterclass_id INTEGER NOT NULL, " & _
                                  "readvalue INTEGER NOT NULL, " & _
                                  "ip TEXT NOT NULL, " & _
                                  "model TEXT NOT NULL, " & _
                                  "details TEXT NOT NULL)"
                cmd.ExecuteNonQuery()
            End If


            'Crear tabla control con si columnas
            If Not TableExists(cn, "control") Then 'si la base no existe, la creamos
                WriteLog("DB;-;Crea tabla;Client.control", False)
                ' UpdateVersion keeps this table as a single row with id 1.
                cmd.CommandText = "CREATE TABLE control (" & _
                                  "id INTEGER PRIMARY KEY NOT NULL, " & _
                                  "version TEXT NOT NULL, " & _
                                  "fecha_version DATETIME NOT NULL)"
                cmd.ExecuteNonQuery()
            End If


            cmd.Dispose()
            cmd = Nothing
        Catch ex As Exception
            WriteLog("DB;-;Crea archivo;Error 11: falló la creación de la base del cliente: " & ex.Message, False)
        End Try

        cn.Close()
        cn = Nothing
    End Sub


    ''' <summary>
    ''' Realiza la purga de contadores viejos
    ''' </summary>
    ''' <remarks></remarks>
    Sub PurgeOldRecords()
        Dim cmd As SQLiteCommand
        Dim cn As New SQLiteConnection

        Try
            cn.ConnectionString = GetConnectionString("Client")
            cn.Open()

            cmd = cn.CreateCommand()
            cmd.CommandType = CommandType.Text

            'Elimina lecturas anteriores a un mes
            WriteLog("DB;-;Elimina lecturas antiguas", False)
            ' The cutoff is a bare date string compared as text against full timestamps. A reading
            ' taken on the cutoff day itself sorts after the bare date and is kept, while anything
            ' from an earlier day is deleted.
            cmd.CommandText = "DELETE FROM counters WHERE readdate < '" & Now.AddMonths(-1).ToString("yyyy-MM-dd") & "'"
            ' The timeout is 60 seconds, longer than the 30 used for single-row writes, to allow
            ' for a large delete.
            cmd.CommandTimeout = 60
            cmd.ExecuteNonQuery()

            cmd.Dispose()
            cmd = Nothing
        Catch ex As Exception
            WriteLog("DB;-;Elimina lecturas antiguas;Error 12: falló la eliminación de contadores preexistentes en la base del cliente: " & ex.Message, False)
        End Try

        cn.Close()
        cn = Nothing
    End Sub

    ''' <summary>
    ''' Verifica la existencia del nro de serie
    ''' </summary>
    ''' <param name="SN"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function DeviceExists(ByVal SN As String) As Boolean
        ' There is no Try here, so a failure to open the connection or run the query reaches the
        ' caller.
        Dim cmd As SQLiteCommand
        Dim cn As New SQLiteConnection
        DeviceExists = False
        cn.ConnectionString = GetConnectionString("System")
        cn.Open()

        cmd = cn.CreateCommand()
        cmd.CommandType = CommandType.Text

        ' SQLStr trims SN, so the match is exact on the trimmed serial and case-sensitive.
        cmd.CommandText = "Select serialnumber From machines WHERE serialnumber = " & SQLStr(SN)
        Dim r As SQLiteDataReader = cmd.ExecuteReader()

        If r.Read() Then
            ' Any returned row makes the result True.
            If Not r("serialnumber") Is Nothing Then
                DeviceExists = True
            End If
        End If

        r.Close()

        cmd.Dispose()
        cmd = Nothing

        cn.Close()
        cn = Nothing
    End Function

    ''' <summary>
    ''' Devuelve la fecha de la última lectura del equipo
    ''' </summary>
    ''' <param name="SN"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetLastCheck(ByVal SN As String) As DateTime
        Dim cmd As SQLiteCommand
        Dim cn As New SQLiteConnection

        ' This fixed default is returned when the serial has no readings. The string is converted
        ' to DateTime on assignment.
        GetLastCheck = "1900-01-01 00:00"
        cn.ConnectionString = GetConnectionString("Client")
        cn.Open()

        cmd = cn.CreateCommand()
        cmd.CommandType = CommandType.Text

        ' LIMIT 0,1 means offset 0 and one row. Together with DESC on the sortable timestamp text,
        ' this picks the newest reading.
        cmd.CommandText = "Select readdate as Ultima From counters WHERE serialnumber = " & SQLStr(SN) & " ORDER BY readdate DESC LIMIT 0,1"
        Dim r As SQLiteDataReader = cmd.ExecuteReader()

        If r.Read() Then
            If Not r("Ultima") Is Nothing Then
                ' The value read is converted to DateTime on assignment, replacing the default.
                GetLastCheck = r("Ultima")
            End If
        End If

        r.Close()

        cmd.Dispose()
        cmd = Nothing

        cn.Close()
        cn = Nothing

    End Function

    ''' <summary>
    ''' Devuelve los OIDs para un determinado tipo
    ''' </summary>
    ''' <param name="TipoOID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetOIDs(ByVal TipoOID As clsOid.tipoOid) As Collection
        Dim cmd As SQLiteCommand
        Dim cn As New SQLiteConnection

        ' An empty Collection is returned when no row matches the class.
        Dim myOids As New Collection

        cn.ConnectionString = GetConnectionString("System")
        cn.Open()

        cmd = cn.CreateCommand()
        cmd.CommandType = CommandType.Text
        ' Converting the enum to String gives its numeric value, which is then quoted. SQLite
        ' applies the INT column's numeric affinity to the quoted literal, so '2' still matches 2.
        cmd.CommandText = "SELECT * FROM oids WHERE oidclass_id = " & SQLStr(TipoOID) & " ORDER BY orden"

        Dim r As SQLiteDataReader = cmd.ExecuteReader()
        While r.Read()
            If Not r("oid") Is Nothing Then
                ' Catalogue OIDs always get factor 1 and are tagged with the class that was
                ' requested.
                myOids.Add(New clsOid(r("id"), r("oid"), r("name"), 1, TipoOID))
            End If
        End While

        r.Close()

        cmd.Dispose()
        cmd = Nothing

        cn.Close()
        cn = Nothing

        Return myOids
    End Function

    ''' <summary>
    ''' retorna los oids para las clases de contador dado un equipo
    ''' </summary>
    ''' <param name="IdClaseContador"></param>
    ''' <param name="maquina"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetSpecificOIDs(ByVal IdClaseContador As Long, ByVal maquina As clsMaquina) As Collection
        Dim cn As New SQLiteConnection
        Dim cmd As SQLiteCommand
        Dim myOids As New Collection
        ' An ID of 0, which GetDevice leaves for an unknown serial, returns an empty collection
        ' without opening the database.
        If maquina.ID > 0 Then
            cn.ConnectionString = GetConnectionString("System")
            cn.Open()

            cmd = cn.CreateCommand()
            cmd.CommandType = CommandType.Text
            ' The LEFT JOIN combined with "not c.oid_id is null" keeps only OIDs that have a
            ' consultas row. counterclass_id, article_id and duplex have no prefix, and they
            ' resolve to consultas because oids has none of those columns. For article 5, duplex
            ' on and class 20, the query returns the consultas rows with 5, 1 and 20, in the OIDs'
            ' Orden order.
            cmd.CommandText = "SELECT o.id as ID, o.oid as OID, o.name as Descripcion, c.factor as Factor FROM oids o " &
                              "LEFT JOIN consultas c ON c.oid_id = o.id " &
                              "WHERE not c.oid_id is null  " &
                              "AND counterclass_id = " & SQLStr(IdClaseContador) &
                              " AND article_id = " & SQLStr(maquina.idArticulo) &
                              " AND duplex = " & SQLBool(maquina.Duplex) &
                              " ORDER BY o.orden"

            Dim r As SQLiteDataReader = cmd.ExecuteReader()
            While r.Read()
                If Not r("OID") Is Nothing Then
                    ' Every OID found this way is tagged toGenerico, whatever its oidclass_id, and
                    ' carries the factor from consultas.
                    myOids.Add(New clsOid(r("ID"), r("OID"), r("Descripcion"), r("Factor"), clsOid.tipoOid.toGenerico))
                End If
            End While

            r.Close()

            cmd.Dispose()
            cmd = Nothing

            cn.Close()
            cn = Nothing
        End If

        Return myOids
    End Function

    ''' <summary>
    ''' Devuelve las clases de un contador para una determinada máquina
    ''' </summary>
    ''' <param name="maquina"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetClasesContadores(ByVal maquina As clsMaquina) As Collection
        Dim cmd As SQLiteCommand
        Dim cn As New SQLiteConnection
        Dim Clases As New Collection

        If maquina.ID > 0 Then
            cn.ConnectionString = GetConnectionString("System")
            cn.Open()

            cmd = cn.CreateCommand()
            cmd.CommandType = CommandType.Text
            ' SQLStr turns the numeric ID into a quoted string, and the integer affinity of
            ' machine_id still lets it match. The ascending order returns class 10 before 20.
            cmd.CommandText = "SELECT counterclass_id FROM machine_counterclasses WHERE machine_id = " & SQLStr(maquina.ID) & " ORDER BY counterclass_id"

            Dim r As SQLiteDataReader = cmd.ExecuteReader()
            While r.Read()
                If Not r("counterclass_id") Is Nothing Then
                    ' Values are added as the reader returns them, with no key, so the caller gets
                    ' them in ascending class order.
                    Clases.Add(r("counterclass_id"))
                End If
            End While

            r.Close()

            cmd.Dispose()
            cmd = Nothing

            cn.Close()
            cn = Nothing
        End If

        Return Clases
    End Function


    ''' <summary>
    ''' Actualiza o inserta el contador en la base del cliente
    ''' </summary>
    ''' <param name="Maquina">Maquina</param>
    ''' <param name="IdClaseContador">ID de la clase de contador</param>
    ''' <param name="Counter">Valor del contador</param>
    ''' <remarks></remarks>
    Sub SaveCounter(ByVal Maquina As clsMaquina, ByVal IdClaseContador As Long, ByVal Counter As Long)
        Dim cmd As SQLiteCommand
        Dim cn As New SQLiteConnection
        ' The connection is opened before the Try, so a failure to open reaches the caller instead
        ' of being logged.
        cn.ConnectionString = GetConnectionString("Client")
        cn.Open()

        cmd = cn.CreateCommand()
        cmd.CommandType = CommandType.Text

        Dim myOperation As String, mySQL2 As String, myR As SQLiteDataReader

        Try

            ' A reading counts as existing only if date(readdate) equals today's local date. The
            ' group id comes from settings through GetIdGrupoEmpresario, not from
            ' Maquina.idGrupoEmpresario.
            cmd.CommandText = "SELECT serialnumber FROM counters WHERE econgroup_id = " & SQLStr(GetIdGrupoEmpresario().ToString()) & " AND serialnumber = " & SQLStr(Maquina.SN) &
                                                                     " AND counterclass_id = " & SQLStr(IdClaseContador) &
                                                                     " AND date(readdate) = date('now','localtime')"

            myR = cmd.ExecuteReader()
            ' The first reading of a class today inserts a row. A second reading the same day
            ' overwrites readvalue, ip, model and details and moves readdate to now. The first
            ' reading on the next day inserts a new row, so each day keeps only its latest value.
            If myR.Read() Then
                myOperation = "actualización"
                ' The UPDATE repeats the SELECT's WHERE clause, so it changes the same rows the
                ' check found, and all of them if there are several.
                mySQL2 = "UPDATE counters SET " &
                         "readvalue = " & SQLStr(Counter) & ", " &
                         "ip = " & SQLStr(Maquina.IP) & ", " &
                         "model = " & SQLStr(Maquina.Model) & ", " &
                         "details = " & SQLStr(Maquina.Observaciones) & ", " &
                         " readdate = datetime('now','localtime') " &
                         " WHERE econgroup_id =" & SQLStr(GetIdGrupoEmpresario().ToString()) & " AND serialnumber = " & SQLStr(Maquina.SN) &
                         " AND counterclass_id = " & SQLStr(IdClaseContador) &
                         " AND date(readdate) = date('now','localtime')"
            Else
                myOperation = "alta"

                ' client_id is taken from Maquina.idEmpresa. readdate is set by SQLite in local
                ' time, so it has the format that the day check, the purge and GetLastCheck rely
                ' on.
                mySQL2 = "INSERT INTO counters (econgroup_id, client_id, serialnumber, readdate, counterclass_id, readvalue, ip, model, details) VALUES (" &
                          SQLStr(GetIdGrupoEmpresario().ToString()) & "," &
                          SQLStr(Maquina.idEmpresa) & "," &
                          SQLStr(Maquina.SN) & "," &
                          "datetime('now','localtime')," &
                          SQLStr(IdClaseContador) & "," &
                          SQLStr(Counter) & "," &
                          SQLStr(Maquina.IP) & "," &
                          SQLStr(Maquina.Model) & "," &
                          SQLStr(Maquina.Observaciones) & ")"

            End If
            ' The reader is closed before the same command gets new text and runs again, so the
            ' command is not reused while its reader is still open.
            myR.Close()

            cmd.CommandText = mySQL2
            cmd.CommandTimeout = 30
            cmd.ExecuteNonQuery()

            WriteLog("DB;" & Maquina.IP & ";Persistiendo Lectura;" &
                          ";Clase:" & IdClaseContador &
                          ";Valor:" & Counter.ToString() &
                          ";" & Maquina.SN & ";" & myOperation, False)
        Catch ex As Exception
            ' The logged CommandText is the SELECT if the failure happened while checking, or the
            ' write statement otherwise. This shows which of the two steps failed.
            WriteLog("DB;" & Maquina.IP & ";Persistiendo Lectura;Error 13: falló la grabación en la basde del cliente: " & ex.Message & " (" & cmd.CommandText & ")", False)
        End Try

        cmd.Dispose()
        cmd = Nothing
        ' Open ran before the Try, so the connection is normally open here whatever the outcome.
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If

        cn = Nothing

    End Sub

    ''' <summary>
    ''' Actualiza la versión actual del proceso
    ''' </summary>
    ''' <param name="Version"></param>
    ''' <remarks></remarks>
    Sub UpdateVersion(ByVal Version As String)
        ' The same check-then-write pattern as SaveCounter, applied to the single control row.
        Dim cmd As SQLiteCommand
        Dim cn As New SQLiteConnection
        cn.ConnectionString = GetConnectionString("Client")
        cn.Open()

        cmd = cn.CreateCommand()
        cmd.CommandType = CommandType.Text

        Dim myOperation As String, mySQL2 As String, myR As SQLiteDataReader

        Try
            cmd.CommandText = "SELECT id FROM control WHERE id = 1"

            myR = cmd.ExecuteReader()
            If myR.Read() Then
                myOperation = "actualización"
                mySQL2 = "UPDATE control SET version = " & SQLStr(Version) & ", fecha_version = datetime('now','localtime') " &
                         " WHERE id = 1"

            Else
                myOperation = "alta"

                ' The quoted '1' is stored as the integer 1 through the INTEGER PRIMARY KEY
                ' affinity, so the "id = 1" lookup finds it on later runs and updates it instead
                ' of inserting again.
                mySQL2 = "INSERT INTO control (id, version, fecha_version) VALUES (" &
                          SQLStr("1") & "," &
                          SQLStr(Version) & "," &
                          "datetime('now','localtime') )"

            End If
            myR.Close()

            cmd.CommandText = mySQL2
            cmd.CommandTimeout = 30
            cmd.ExecuteNonQuery()

            WriteLog("DB;CONTROL;Actualizando versión;Versión:" & Version, False)
        Catch ex As Exception
            ' This reuses error number 13 from SaveCounter; the action field "Actualizando
            ' versión" tells the two apart in the log.
            WriteLog("DB;CONTROL;Actualizando versión;Error 13: falló la grabación en la basde del cliente: " & ex.Message & " (" & cmd.CommandText & ")", False)
        End Try

        cmd.Dispose()
        cmd = Nothing
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If

        cn = Nothing
    End Sub

    ''' <summary>
    ''' When no machine row matches, the result is a clsMaquina with ID 0 and the requested serial.
    ''' GetSpecificOIDs and GetClasesContadores treat that ID as no machine and return empty
    ''' collections.
    ''' </summary>
    Public Function GetDevice(ByVal SN As String) As clsMaquina
        Dim cmd As SQLiteCommand
        Dim cn As New SQLiteConnection
        GetDevice = New clsMaquina(0, SN)
        cn.ConnectionString = GetConnectionString("System")
        cn.Open()

        cmd = cn.CreateCommand()
        cmd.CommandType = CommandType.Text

        ' The LEFT JOINs keep the machine row even when its client, article or brand row is
        ' missing. Marca comes from brands through the article, and idGrupoEmpresario comes from
        ' the client's econgroup_id.
        cmd.CommandText = "SELECT m.id as Id, m.serialnumber as SN, m.article_id as idArticulo, c.econgroup_id as idGrupoEmpresario, m.client_id as idEmpresa, " &
                          "m.ip as IP, m.ipmask as Mask, m.gateway as Gateway, b.name as Marca, a.name as Modelo, m.status as Estado " &
                          "FROM machines m " &
                          "LEFT JOIN clients c ON c.id = m.client_id " &
                          "LEFT JOIN articles a ON a.id = m.article_id " &
                          "LEFT JOIN brands b ON b.id = a.brand_id " &
                          "WHERE serialnumber = " & SQLStr(SN)

        Dim r As SQLiteDataReader = cmd.ExecuteReader()

        If r.Read() Then
            ' The LEFT JOINs give DBNull for a missing client, article or brand. Appending ""
            ' turns DBNull into "", so those fields come back empty, and Val reads a missing
            ' client's group as 0 (no group) instead of failing the conversion.
            GetDevice.ID = Trim(r("Id") & "")
            GetDevice.SN = Trim(r("SN") & "")
            GetDevice.idArticulo = Trim(r("idArticulo") & "")
            GetDevice.idGrupoEmpresario = Val(r("idGrupoEmpresario") & "")
            GetDevice.idEmpresa = Trim(r("idEmpresa") & "")

            GetDevice.IP = Trim(r("IP") & "")
            GetDevice.Mask = Trim(r("Mask") & "")
            GetDevice.Gateway = Trim(r("Gateway") & "")
            GetDevice.Marca = Trim(r("Marca") & "")
            GetDevice.Model = Trim(r("Modelo") & "")
            ' Estado is True only when status reads exactly "1"; 0, an empty value or any other
            ' value gives False.
            GetDevice.Estado = (Trim(r("Estado") & "") = "1")
        End If

        r.Close()

        cmd.Dispose()
        cmd = Nothing

        cn.Close()
        cn = Nothing
    End Function


    ''' <summary>
    ''' The value is trimmed, each single quote is doubled and the result is wrapped in quotes, so
    ''' "a'b " becomes 'a''b'. Numbers passed in are converted to text first, so 20 becomes '20',
    ''' and a Nothing argument yields ''.
    ''' </summary>
    Public Function SQLStr(ByVal Texto As String) As String
        SQLStr = "'" & Replace(Trim(Texto) & "", "'", "''") & "'"
        'REEMPLAZAR COMILLAS SIMPLES EN CADENA
    End Function
    ''' <summary>
    ''' Returns 1 or 0 without quotes, matching the 0/1 values the TINYINT duplex and status columns
    ''' hold.
    ''' </summary>
    Public Function SQLBool(ByVal Opcion As Boolean) As String
        If Opcion Then
            SQLBool = "1"
        Else
            SQLBool = "0"
        End If
    End Function
    ''' <summary>
    ''' Only the first character is tested, against codes 32 to 126, the printable range including
    ''' space. An empty string throws from Substring, but Normalize always passes exactly one
    ''' character.
    ''' </summary>
    Public Function EsASCII(ByVal C As String) As Boolean
        EsASCII = (Asc(C.Substring(0, 1)) >= 32 And Asc(C.Substring(0, 1)) <= 126)
    End Function
    ''' <summary>
    ''' Accepts only the ASCII digits (48 to 57) and the letters A to Z (65 to 90) and a to z (97 to
    ''' 122). Accented letters and the underscore test False.
    ''' </summary>
    Public Function EsAlfanumerico(ByVal C As String) As Boolean
        Return (Asc(C.Substring(0, 1)) >= 48 And Asc(C.Substring(0, 1)) <= 57) Or
               (Asc(C.Substring(0, 1)) >= 65 And Asc(C.Substring(0, 1)) <= 90) Or
               (Asc(C.Substring(0, 1)) >= 97 And Asc(C.Substring(0, 1)) <= 122)
    End Function
    ''' <summary>
    ''' Text starting with "%" is read as a run of %hh groups. For "%41%42", i=1 takes "41" and
    ''' gives "A", then i=4 takes "42" and gives "B", so the result is "AB". Any other text is
    ''' returned unchanged.
    ''' </summary>
    Public Function HexaToString(ByVal Texto As String) As String
        Dim i As Integer
        If Texto.Substring(0, 1) = "%" Then
            HexaToString = ""
            ' The prefix is removed only when the text is longer than six characters, so text that
            ' is exactly this prefix is decoded as two groups.
            If Len(Texto) > 6 AndAlso Texto.Substring(0, 6) = "%01%15" Then
                Texto = Mid(Texto, 7)
            End If
            ' Stepping by 3 assumes every group is exactly three characters. The character at each
            ' group's start is skipped without being checked.
            For i = 1 To Len(Texto) Step 3
                HexaToString += Chr(CInt("&h" & Mid(Texto, i + 1, 2)))
            Next
        Else
            HexaToString = Texto
        End If
    End Function
    ''' <summary>
    ''' Turns raw text into a compact token, for example "AB 12." into "AB_12". The first pass spans
    ''' 0 to 4 and drops the trailing dot. "AB 12" has no "%", so HexaToString leaves it unchanged.
    ''' The alphanumeric span is again 0 to 4, and the space becomes "_".
    ''' </summary>
    Function Normalize(ByVal Texto As String) As String
        Dim i As Integer, iniStr As Integer, endStr As Integer
        Normalize = ""

        ' iniStr starts past the end and endStr before the start, so the first qualifying
        ' character sets both.
        iniStr = Texto.Length
        endStr = -1


        ' iniStr ends as the index of the first printable ASCII character and endStr as the index
        ' of the last printable one that is not a dot. Trailing dots are cut off, while leading
        ' dots are kept.
        For i = 0 To Texto.Length - 1
            If EsASCII(Texto.Substring(i, 1)) Then
                If iniStr > i Then iniStr = i
                If endStr < i Then
                    If InStr(".", Texto.Substring(i, 1)) <= 0 Then
                        endStr = i
                    End If
                End If
            End If
        Next

        ' This only runs when the printable span covers at least two positions. A single printable
        ' character leaves endStr equal to iniStr, and the result stays "".
        If endStr > iniStr Then
            ' The span from iniStr to endStr, both inclusive, is what gets decoded. Control bytes
            ' before and after the text never reach HexaToString, and the span is never empty
            ' there.
            Texto = HexaToString(Texto.Substring(iniStr, endStr - iniStr + 1))
            ' The suffix is checked on the decoded text, so it is removed whether it arrived plain
            ' or as %hh groups.
            If Texto.EndsWith("-54-0") Then Texto = Texto.Substring(0, Texto.Length - 5)
            iniStr = Texto.Length
            endStr = -1
            ' The second pass narrows the text to its first and last ASCII letter or digit. Text
            ' with no letter or digit at all becomes "".
            For i = 0 To Texto.Length - 1
                If EsAlfanumerico(Texto.Substring(i, 1)) Then
                    If iniStr > i Then iniStr = i
                    If endStr < i Then endStr = i
                End If
            Next
            Texto = If(endStr < 0, "", Texto.Substring(iniStr, endStr - iniStr + 1))
            ' Each non-alphanumeric character left inside the span becomes one "_", so "A-B.C"
            ' becomes "A_B_C".
            For i = 0 To Texto.Length - 1
                If EsAlfanumerico(Texto.Substring(i, 1)) Then
                    Normalize += Texto.Substring(i, 1)
                Else
                    Normalize += "_"
                End If
            Next
        End If
    End Function


    ''' <summary>
    ''' Any name other than "System" or "Client" gives an empty string. "[APP_PATH]" is replaced
    ''' with the folder of the running program plus a backslash, so a Data Source of
    ''' "[APP_PATH]x.db" points to x.db beside the executable.
    ''' </summary>
    Public Function GetConnectionString(ByVal dbName As String) As String
        Dim res As String = ""

        Select Case dbName
            Case "System"
                res = My.Settings.connStringSystem
            Case "Client"
                res = My.Settings.connStringClient
        End Select

        Return res.Trim.Replace("[APP_PATH]", ApplicationPath() & "\")
    End Function

    Function GetIdGrupoEmpresario() As Long
        ' SaveCounter uses this settings value both to find today's reading and to fill
        ' econgroup_id in new rows.
        Return My.Settings.idGrupoEmpresario
    End Function

    Private Function ApplicationPath() As String
        ' This is the folder of the started program's assembly, not the current working directory,
        ' so database paths stay fixed whatever folder the program is launched from.
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location)
    End Function

End Module
