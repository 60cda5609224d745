Imports System.ServiceProcess
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Reflection
Imports System.Data.SQLite
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Data access for three SQLite files: System (OID catalog, classes, brands, articles, consultas
''' and the machine fleet), Client (counters, supplies, control, valorOid) and Insumos (valorOid).
''' Each method opens its own connection instead of sharing one.
''' </summary>
Module ModImpresiones

    ' Verifica la existencia de la tabla indicada por el parámetro
    Function TableExists(ByVal cn As SQLiteConnection, ByVal tablename As String) As Boolean

        Dim rs As SQLiteDataReader ' Para ver qué tablas existen
        Dim cm As SQLiteCommand ' Objeto SQLiteCommand para realizar la operación 
        Dim Existe As Boolean = False ' Indica no existencia de la tabla por default

        ' cn must already be open. The table name is trimmed by SQLStr and matched exactly against
        ' sqlite_master.
        cm = cn.CreateCommand
        cm.CommandType = CommandType.Text
        cm.CommandText = "SELECT name FROM sqlite_master WHERE type='table' AND name=" & SQLStr(tablename)

        ' A row comes back only for an existing table, so a successful Read decides the result.
        rs = cm.ExecuteReader()

        If rs.Read Then
            If Not rs.Item("name") Is Nothing Then ' La tabla existe
                Existe = True
            End If
        End If

        rs.Close()
        cm.Dispose()
        cm = Nothing

        TableExists = Existe

    End Function

    ''' <summary>
    ''' Realiza la creación de bases del sistema.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CreateDatabase()
        ' The order matters. PurgeOldRecords opens the Client database and deletes from counters,
        ' so CreateClientDatabase must run first. On a first start the purge then finds an empty
        ' table. The Insumos database is not created from here.
        CreateSystemDatabase()
        CreateClientDatabase()
        PurgeOldRecords()
    End Sub

    ''' <summary>
    ''' Crea la estructura de la base de datos del sistema
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CreateSystemDatabase()

        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand

        Try

            ' Crea el archivo si no existe
            If Dir(My.Settings.sysDbFullPath.Trim, FileAttribute.Normal) = "" Then
                WriteLog("DB;-;Crea archivo;" & My.Settings.sysDbFullPath.Trim, False)
                SQLiteConnection.CreateFile(My.Settings.sysDbFullPath.Trim)
                WriteLog("DB;-;Archivo creado correctamente;" & My.Settings.sysDbFullPath.Trim, True)
            End If

            cn.ConnectionString = GetConnectionString("System")
            cn.Open()

            cm = cn.CreateCommand

            cm.CommandType = CommandType.Text

            ' Base de clases de OID
            If Not TableExists(cn, "oidclasses") Then
                ' Seed rows are inserted only in the run that creates the table. Editing these
                ' lists affects new databases only; an existing file keeps its rows.
                WriteLog("DB;-;Crea tabla;System.oidclasses", True)
                ' The CREATE and the seed inserts run as separate statements. If the inserts fail,
                ' the table remains, and later starts skip seeding because TableExists then
                ' returns True.
                cm.CommandText = "CREATE TABLE oidclasses (id INTEGER PRIMARY KEY NOT NULL, " & _
                    "name TEXT NOT NULL)"
                cm.ExecuteNonQuery()

                ' All semicolon-separated statements in CommandText run in the single
                ' ExecuteNonQuery call below.
                cm.CommandText = "insert into oidclasses values (0,'Obtencion de lectura de contadores');"
                cm.CommandText += "insert into oidclasses values (1,'Obtencion del nro de serie');"
                cm.CommandText += "insert into oidclasses values (2,'Obtencion del modelo');"
                cm.CommandText += "insert into oidclasses values (3,'Deteccion Duplex habilitado');"
                cm.CommandText += "insert into oidclasses values (4,'Obtencion del contador total');"
                cm.CommandText += "insert into oidclasses values (5,'Obtencion de cantidad de colores');"
                cm.CommandText += "insert into oidclasses values (6,'Obtencion del fabricante');"
                cm.CommandText += "insert into oidclasses values (7,'Obtencion de Insumos');"
                cm.CommandText += "insert into oidclasses values (8,'Obtencion de SysContact');"
                cm.CommandText += "insert into oidclasses values (9,'Obtencion de SysLocation');"

                cm.ExecuteNonQuery()

            End If

            If Not TableExists(cn, "oids") Then
                WriteLog("DB;-;Crea tabla;System.oids", False)
                ' The id values are referenced from consultas.oid_id and valorOid.stc_oids_id, so
                ' seeded ids must not change. Gaps in the numbering are harmless. GetOIDs returns
                ' each class in ascending Orden: for serial numbers, the Orden 1 vendor rows come
                ' first, then HP at 2, then the PWG and Interface rows at 3.
                cm.CommandText = "CREATE TABLE oids (id INTEGER PRIMARY KEY NOT NULL, " & _
                    "oid TEXT NOT NULL, name TEXT NOT NULL, oidclass_id INT NOT NULL, Orden INT NOT NULL)"

                cm.ExecuteNonQuery()

                ' Base de OIDs
                ' Clase 1 - OIDs asociados a número de serie
                cm.CommandText = "insert into oids values (1,'1.3.6.1.2.1.43.5.1.1.17.1','Numero de Serie PWG',1,3);"
                cm.CommandText += "insert into oids values (2,'1.3.6.1.4.1.641.2.1.2.1.6.1','Numero de Serie LEX',1,1);"
                cm.CommandText += "insert into oids values (3,'1.3.6.1.4.1.11.2.3.9.4.2.1.1.3.3.0','Numero de Serie HP (Puede ser Hexa)',1,2);"
                cm.CommandText += "insert into oids values (4,'1.3.6.1.4.1.236.11.5.1.1.1.4.0','Numero de Serie SAMSUNG',1,1);"
                cm.CommandText += "insert into oids values (5,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.1.0','Numero de Serie BROTHER',1,1);"
                cm.CommandText += "insert into oids values (6,'1.3.6.1.4.1.367.3.2.1.2.1.4.0','Numero de Serie RICOH',1,1);"
                cm.CommandText += "insert into oids values (7,'1.3.6.1.4.1.253.8.53.3.2.1.3.1','Numero de Serie XEROX',1,1);"

                ' Clase 5 - OIDs asociados a cantidad de colores
                cm.CommandText += "insert into oids values (8,'1.3.6.1.2.1.43.10.2.1.6.1.1','Cantidad de Colores PWG',5,1);"

                ' Clase 3 - OIDs asociados a detección duplex
                cm.CommandText += "insert into oids values (9,'1.3.6.1.2.1.43.13.4.1.9.0.1.2','Posee Duplex',3,1);"

                ' Clase 6 - OIDs asociados a marca
                cm.CommandText += "insert into oids values (10,'1.3.6.1.2.1.43.8.2.1.14.1.1','Fabricante PWG',6,1);"

                ' Clase 2 - OIDs Asociados a Modelo
                cm.CommandText += "insert into oids values (11,'1.3.6.1.2.1.1.1.0','Descripcion Generica',2,3);"
                cm.CommandText += "insert into oids values (12,'1.3.6.1.2.1.25.3.2.1.3.1','Descripcion Host',2,2);"
                cm.CommandText += "insert into oids values (13,'1.3.6.1.4.1.11.2.3.9.4.2.1.1.3.2.0','Modelo HP (Puede ser Hexa)',2,1);"
                cm.CommandText += "insert into oids values (14,'1.3.6.1.4.1.641.2.1.2.1.2.1','Modelo LEX',2,1);"
                cm.CommandText += "insert into oids values (15,'1.3.6.1.4.1.2435.2.4.3.2435.5.13.3.0','Modelo Brother',2,1);"
                cm.CommandText += "insert into oids values (16,'1.3.6.1.4.1.236.11.5.11.53.31.1.4.0','Modelo Samsung',2,1);"
                cm.CommandText += "insert into oids values (17,'1.3.6.1.4.1.367.3.2.1.1.1.1.0','Modelo Ricoh',2,1);"
                cm.CommandText += "insert into oids values (18,'1.3.6.1.4.1.253.8.53.3.2.1.2.1','Modelo Xerox',2,1);"

                ' Clase 4 - OIDs totales
                cm.CommandText += "insert into oids values (19,'1.3.6.1.2.1.43.10.2.1.4.1.1','Contador Total PWG',4,1);"

                ' Clase 0 - OIDs asociados a contadores direccionados
                cm.CommandText += "insert into oids values (20,'1.3.6.1.4.1.11.2.3.9.4.2.1.4.1.2.7.0','HP Contador Color',0,1);"
                ' Several rows share one OID string under different ids. This lets consultas tie
                ' each article to its own row and factor.
                cm.CommandText += "insert into oids values (21,'1.3.6.1.2.1.43.10.2.1.4.1.1','HP Contador Total',0,1);"
                cm.CommandText += "insert into oids values (22,'1.3.6.1.4.1.641.2.1.5.3.0','Contador Color Lexmark',0,1);"
                cm.CommandText += "insert into oids values (23,'1.3.6.1.4.1.641.2.1.5.1.0','Contador Total Lexmark',0,1);"
                cm.CommandText += "insert into oids values (24,'1.3.6.1.4.1.236.11.5.11.53.11.1.1.0','Samsung Color',0,1);"
                cm.CommandText += "insert into oids values (25,'1.3.6.1.4.1.236.11.5.11.53.11.1.2.0','Samsung Total',0,1);"
                cm.CommandText += "insert into oids values (26,'1.3.6.1.4.1.367.3.2.1.2.19.5.1.9.3','Ricoh 3800 Mono',0,1);"
                cm.CommandText += "insert into oids values (27,'1.3.6.1.4.1.367.3.2.1.2.19.5.1.9.4','Ricoh 3800 Color',0,1);"
                cm.CommandText += "insert into oids values (28,'1.3.6.1.4.1.367.3.2.1.2.19.5.1.9.1','Ricoh 3800 Total',0,1);"


                ' Clase 0 - OIDs asociados a contadores direccionados y auxiliares
                ' Samsung 660
                cm.CommandText += "insert into oids values (29,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.1','Aux Samsung 660_1',0,1);"
                cm.CommandText += "insert into oids values (30,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.2','Aux Samsung 660_2',0,1);"
                cm.CommandText += "insert into oids values (31,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.3','Aux Samsung 660_3',0,1);"
                cm.CommandText += "insert into oids values (32,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.4','Aux Samsung 660_4',0,1);"
                cm.CommandText += "insert into oids values (33,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.5','Aux Samsung 660_5',0,1);"
                cm.CommandText += "insert into oids values (34,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.6','Aux Samsung 660_6',0,1);"
                cm.CommandText += "insert into oids values (35,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.7','Aux Samsung 660_7',0,1);"
                cm.CommandText += "insert into oids values (36,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.8','Aux Samsung 660_8',0,1);"
                cm.CommandText += "insert into oids values (37,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.9','Aux Sam Digitalizacion',0,1);"
                cm.CommandText += "insert into oids values (38,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.17','Aux Sam Digitalizacion',0,1);"
                cm.CommandText += "insert into oids values (39,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.25','Aux Sam Digitalizacion',0,1);"
                cm.CommandText += "insert into oids values (40,'1.3.6.1.4.1.236.11.5.11.53.11.2.1.7.1.33','Aux Sam Digitalizacion',0,1);"

                ' Brother 9800
                cm.CommandText += "insert into oids values (41,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.1','Aux Brother Color 1',0,1);"
                cm.CommandText += "insert into oids values (42,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.2','Aux Brother Color 2',0,1);"
                cm.CommandText += "insert into oids values (43,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.3','Aux Brother Color 3',0,1);"
                cm.CommandText += "insert into oids values (44,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.4','Aux Brother Color 4',0,1);"
                cm.CommandText += "insert into oids values (45,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.5','Aux Brother Color 5',0,1);"
                cm.CommandText += "insert into oids values (46,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.6','Aux Brother Color 6',0,1);"
                cm.CommandText += "insert into oids values (47,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.7','Aux Brother Color 7',0,1);"
                cm.CommandText += "insert into oids values (48,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.8','Aux Brother Color 8',0,1);"
                cm.CommandText += "insert into oids values (49,'1.3.6.1.4.1.2435.2.3.9.4.2.1.5.5.52.21.1.3.9','Aux Brother Color 9',0,1);"

                ' Clase 1 Nro de serie
                cm.CommandText += "insert into oids values (50,'1.3.6.1.4.1.1248.1.2.2.1.1.1.5.1','Numero de Serie Seiko',1,1);"
                cm.CommandText += "insert into oids values (51,'1.3.6.1.4.1.1347.43.5.1.1.28.1','Numero de Serie Kyocera',1,1);"
                cm.CommandText += "insert into oids values (52,'1.3.6.1.4.1.2001.1.1.1.1.11.1.10.45.0','Numero de Serie Okidata',1,1);"
                cm.CommandText += "insert into oids values (53,'1.3.6.1.4.1.23.2.32.4.3.0','Numero de Serie Novell',1,1);"
                cm.CommandText += "insert into oids values (54,'1.3.6.1.4.1.367.3.2.1.6.1.1.7.1','Numero de Serie Ricoh 2',1,1);"
                cm.CommandText += "insert into oids values (55,'1.3.6.1.2.1.2.2.1.2','Numero de Serie Interface',1,3);"


                ' Clase 2 Modelo
                cm.CommandText += "insert into oids values (56,'1.3.6.1.4.1.11.2.3.9.4.2.1.1.3.10.0','Modelo HP 2',2,1);"
                cm.CommandText += "insert into oids values (57,'1.3.6.1.4.1.1347.43.5.1.1.1.1','Modelo Kyocera',2,1);"
                cm.CommandText += "insert into oids values (58,'1.3.6.1.4.1.2001.1.3.1.1.10.1.0','Modelo Okidata',2,1);"
                cm.CommandText += "insert into oids values (59,'1.3.6.1.4.1.23.2.32.4.2.0','Modelo Novell',2,1);"
                cm.CommandText += "insert into oids values (60,'1.3.6.1.4.1.236.11.5.1.1.1.0','Modelo Samsung 2',2,1);"
                cm.CommandText += "insert into oids values (61,'1.3.6.1.4.1.1602.1.1.1.1.0','Modelo Canon',2,1);"
                cm.CommandText += "insert into oids values (62,'1.3.6.1.4.1.367.3.2.1.7.2.2.3.0','Modelo Ricoh 2',2,1);"


                ' Clase 3 Detección duplex
                cm.CommandText += "insert into oids values (63,'1.3.6.1.2.1.43.13.4.1.9.1.1','Duplex Media Path 1',3,2);"
                cm.CommandText += "insert into oids values (64,'1.3.6.1.2.1.43.13.4.1.9.1.2','Duplex Media Path 2',3,2);"
                cm.CommandText += "insert into oids values (65,'1.3.6.1.2.1.43.13.4.1.9.1.3','Duplex Media Path 3',3,2);"
                cm.CommandText += "insert into oids values (66,'1.3.6.1.2.1.43.13.4.1.9.1.4','Duplex Media Path 4',3,2);"
                cm.CommandText += "insert into oids values (67,'1.3.6.1.2.1.43.13.4.1.9.1.5','Duplex Media Path 5',3,2);"

                ' Clase 0 Contadores
                cm.CommandText += "insert into oids values (68,'1.3.6.1.4.1.253.8.53.13.2.1.6.1.20.33','CNT Xerox Color',0,1);" 'Color
                cm.CommandText += "insert into oids values (70,'1.3.6.1.4.1.253.8.53.13.2.1.6.1.20.33','CNT Xerox Mono',0,1);" 'Mono

                ' Clase 7 Insumos
                cm.CommandText += "insert into oids values (74,'1.3.6.1.2.1.43.11.1.1.8.1.1','CT TB4020/TC9201/TB5370',7,1);" 'Capacidad tóner
                cm.CommandText += "insert into oids values (75,'1.3.6.1.2.1.43.11.1.1.8.1.2','CT IUB 5370/TM9201',7,1);" 'Capacidad Imaging Unit
                cm.CommandText += "insert into oids values (76,'1.3.6.1.2.1.43.11.1.1.8.1.3','CT TY 9201',7,1);" 'Capacidad Toner Yellow
                cm.CommandText += "insert into oids values (77,'1.3.6.1.2.1.43.11.1.1.8.1.4','CT TB 9201',7,1);" 'Capacidad Toner Black
                cm.CommandText += "insert into oids values (78,'1.3.6.1.2.1.43.11.1.1.8.1.5','CT IUC 9201',7,1);" 'Capacidad Imaging Unit Cyan
                cm.CommandText += "insert into oids values (79,'1.3.6.1.2.1.43.11.1.1.8.1.6','CT IUM 9201',7,1);" 'Capacidad Imaging Unit Magenta
                cm.CommandText += "insert into oids values (80,'1.3.6.1.2.1.43.11.1.1.8.1.7','CT IUY 9201',7,1);" 'Capacidad Imaging Unit Yellow
                cm.CommandText += "insert into oids values (81,'1.3.6.1.2.1.43.11.1.1.8.1.8','CT IUB 9201',7,1);" 'Capacidad Imaging Unit Black

                ' From here the class 7 rows use Orden 2, marked as current level, while the
                ' capacity rows above use Orden 1. GetTonerLevelOIDs passes Orden to clsOid as its
                ' fourth argument, so this column alone separates the two kinds.
                cm.CommandText += "insert into oids values (82,'1.3.6.1.2.1.43.11.1.1.9.1.1','F TB4020/TB5370/TC9201',7,2);" 'Toner Nivel actual proporcion
                cm.CommandText += "insert into oids values (83,'1.3.6.1.2.1.43.11.1.1.9.1.2','F IUB5370/TM9201',7,2);" 'Imaging Unit Nivel actual proporcion
                cm.CommandText += "insert into oids values (84,'1.3.6.1.2.1.43.11.1.1.9.1.3','F TY 9201',7,2);" 'Yellow Toner Nivel actual proporcion
                cm.CommandText += "insert into oids values (85,'1.3.6.1.2.1.43.11.1.1.9.1.4','F TB 9201',7,2);" 'Black Toner Nivel actual proporcion
                cm.CommandText += "insert into oids values (86,'1.3.6.1.2.1.43.11.1.1.9.1.5','F IUC 9201',7,2);" ' Cyan Imaging Unit Nivel actual proporcion
                cm.CommandText += "insert into oids values (87,'1.3.6.1.2.1.43.11.1.1.9.1.6','F IUM 9201',7,2);" 'Magenta Imaging Unit Nivel actual proporcion
                cm.CommandText += "insert into oids values (88,'1.3.6.1.2.1.43.11.1.1.9.1.7','F IUY 9201',7,2);" 'Yellow Imaging Unit Nivel actual proporcion
                cm.CommandText += "insert into oids values (89,'1.3.6.1.2.1.43.11.1.1.9.1.8','F IUB 9201',7,2);" 'Black Imaging Unit Nivel actual proporcion


                ' Clase 8 SysContact
                cm.CommandText += "insert into oids values (90,'1.3.6.1.2.1.1.4.0','SysContact',8,1);"

                ' Clase 9 SysLocation
                cm.CommandText += "insert into oids values (91,'1.3.6.1.2.1.1.6.0','SysLocation',9,1);"

                ' Modelo Lexmark Multifunciones Série 7 (CS720, 821, 921, ...)
                '  Clase 0
                cm.CommandText += "insert into oids values (92,'1.3.6.1.4.1.641.6.4.2.1.1.4.1.5','Contador Mono Lexmark CS720',0,1);"
                cm.CommandText += "insert into oids values (93,'1.3.6.1.4.1.641.6.4.2.1.1.4.1.6','Contador Color Lexmark CS720',0,1);"
                'Todos los modelos Lexmark multifunción Color
                cm.CommandText += "insert into oids values (94,'1.3.6.1.4.1.641.2.1.5.2.0','Contador Mono Lexmark Generico',0,1);"

                'Contadores HP
                cm.CommandText += "insert into oids values (95,'1.3.6.1.4.1.11.2.3.9.4.2.1.4.1.2.6.0','Contador Mono HP',0,1);"
                cm.CommandText += "insert into oids values (96,'1.3.6.1.4.1.11.2.3.9.4.2.1.1.16.1.20.1.26.0','Contador Mono HP PageWide Color MFP 586',0,1);"
                cm.CommandText += "insert into oids values (97,'1.3.6.1.4.1.11.2.3.9.4.2.1.1.16.1.20.2.26.0','Contador Color HP PageWide Color MFP 586',0,1);"

                'Modelo
                cm.CommandText += "insert into oids values (99,'1.3.6.1.2.1.43.5.1.1.16.1','Modelo HP',2,1);"

                'Modelo HP E67550
                cm.CommandText += "insert into oids values (100,'1.3.6.1.2.1.43.10.2.1.4.1.1','Contador Mono HP E67550',0,1);"
                cm.CommandText += "insert into oids values (101,'1.3.6.1.4.1.11.2.3.9.4.2.1.4.1.2.7.0','Contador Color HP E67550',0,1);"

                'HP LaserJet 400 color M451dw
                cm.CommandText += "insert into oids values (102,'1.3.6.1.4.1.11.2.3.9.4.2.1.4.1.2.6.0','Contador Mono HP LaserJet 400 color M451dw',0,1);"
                cm.CommandText += "insert into oids values (103,'1.3.6.1.4.1.11.2.3.9.4.2.1.4.1.2.7.0 ','Contador Color HP LaserJet 400 color M451dw',0,1);"

                ' Modelo HP E87640 COLOR LEJET FLOW MFP ENTERPRISE
                cm.CommandText += "insert into oids values (104,'1.3.6.1.2.1.43.10.2.1.4.1.1 ','Contador Total HP Color LaserJet Flow E87640',0,1);"
                cm.CommandText += "insert into oids values (105,'1.3.6.1.4.1.11.2.3.9.4.2.1.4.1.2.7.0','Contador Color HP Color LaserJet Flow E87640',0,1);"

                ' Devuelve el valor de nivel de toner (estructura)
                cm.CommandText += "insert into oids values (106,'1.3.6.1.2.1.43.11.1.1.6.1.1','Info Toner S/N',8,2);"

                ' Row 106 has class 8, so GetSysDataOIDs returns it together with SysContact and
                ' SysLocation.
                cm.ExecuteNonQuery()
            End If

            If Not TableExists(cn, "counterclasses") Then
                WriteLog("DB;-;Crea tabla;System.counterclasses", False)
                cm.CommandText = "CREATE TABLE counterclasses (id INTEGER PRIMARY KEY Not NULL, " & _
                    "name TEXT Not NULL)"
                cm.ExecuteNonQuery()

                ' Counter class ids step by 10. The value 50 (Insumos) is written as a literal in
                ' GetTonerLevelOIDs and SaveSupplies, so renumbering it leaves those queries
                ' matching nothing.
                cm.CommandText = "insert into counterclasses values (10,'Mono');"
                cm.CommandText += "insert into counterclasses values (20,'Color');"
                cm.CommandText += "insert into counterclasses values (30,'Digitalizacion');"
                cm.CommandText += "insert into counterclasses values (40,'Contador total');"
                cm.CommandText += "insert into counterclasses values (50,'Insumos');"
                cm.CommandText += "insert into counterclasses values (60,'SysData');"
                cm.ExecuteNonQuery()

            End If

            If Not TableExists(cn, "brands") Then
                WriteLog("DB;-;Crea tabla;System.brands", False)
                cm.CommandText = "CREATE TABLE brands (id INTEGER PRIMARY KEY NOT NULL, " & _
                    "name TEXT NOT NULL)"
                cm.ExecuteNonQuery()

                cm.CommandText = "insert into brands values (1,'Lexmark');"
                cm.CommandText += "insert into brands values (2,'Hewlett Packard');"
                cm.CommandText += "insert into brands values (3,'Universal');"
                cm.CommandText += "insert into brands values (4,'Xerox');"
                cm.CommandText += "insert into brands values (5,'Minolta');"
                cm.CommandText += "insert into brands values (6,'Epson');"
                cm.CommandText += "insert into brands values (7,'Brother');"
                cm.CommandText += "insert into brands values (8,'Ricoh');"
                cm.CommandText += "insert into brands values (9,'Samsung');"
                cm.CommandText += "insert into brands values (10,'Kodak');"
                cm.ExecuteNonQuery()

            End If

            If Not TableExists(cn, "articles") Then
                WriteLog("DB;-;Crea tabla;System.articles", False)
                cm.CommandText = "CREATE TABLE articles (id INTEGER PRIMARY KEY NOT NULL, " & _
                    "name TEXT NOT NULL, brand_id INTEGER NOT NULL)"
                cm.ExecuteNonQuery()

            End If

            If Not TableExists(cn, "machine_counterclasses") Then
                WriteLog("DB;-;Crea tabla;System.machine_counterclasses", False)
                cm.CommandText = "CREATE TABLE machine_counterclasses (id INTEGER PRIMARY KEY NOT NULL, " & _
                    "machine_id INTEGER NOT NULL, counterclass_id INTEGER NOT NULL)"
                cm.ExecuteNonQuery()

            End If

            If Not TableExists(cn, "machines") Then
                WriteLog("DB;-;Crea tabla;System.machines", False)
                ' GetDevice treats status 1 as active; any other value reads as inactive.
                cm.CommandText = "CREATE TABLE machines (id INTEGER PRIMARY KEY NOT NULL, " & _
                    "serialnumber TEXT NOT NULL, article_id INTEGER NOT NULL, client_id INTEGER NOT NULL, " & _
                    "location_id INTEGER NOT NULL, area_id INTEGER NOT NULL, ip TEXT NOT NULL, " & _
                    "ipmask TEXT NOT NULL, gateway TEXT NOT NULL, status TINYINT NOT NULL, fecha_mod DATETIME NOT NULL, " & _
                    "usuario_mod TEXT NOT NULL)"
                cm.ExecuteNonQuery()

            End If

            If Not TableExists(cn, "consultas") Then
                WriteLog("DB;-;Crea tabla;System.consultas", False)
                ' Each row ties an article, a duplex flag and a counter class to one oids row. Its
                ' factor is handed to clsOid by GetSpecificOIDs, which selects on all three.
                cm.CommandText = "CREATE TABLE consultas (id INTEGER PRIMARY KEY NOT NULL, " & _
                    "article_id INTEGER NOT NULL, duplex TINYINT NOT NULL, oid_id INTEGER NOT NULL, factor INTEGER NOT NULL, " & _
                    "counterclass_id INTEGER NOT NULL)"
                cm.ExecuteNonQuery()

            End If

            If Not TableExists(cn, "clients") Then
                WriteLog("DB;-;Crea tabla;System.clients", False)
                cm.CommandText = "CREATE TABLE clients (id INTEGER PRIMARY KEY NOT NULL, " & _
                    "econgroup_id INTEGER NOT NULL, name TEXT NOT NULL,razonsocial TEXT NOT NULL, " & _
                    "cuit TEXT NOT NULL, status TINYINT NOT NULL,date_mod DATETIME NOT NULL, " & _
                    "user_mod TEXT NOT NULL)"
                cm.ExecuteNonQuery()

            End If

            If Not TableExists(cn, "areas") Then
                WriteLog("DB;-;Crea tabla;System.areas", False)
                cm.CommandText = "CREATE TABLE areas (id INTEGER PRIMARY KEY NOT NULL, " & _
                    "location_id INTEGER NOT NULL, name TEXT NOT NULL,status TINYINT NOT NULL, " & _
                    "date_mod DATETIME NOT NULL, user_mod TEXT NOT NULL)"
                cm.ExecuteNonQuery()

            End If

            If Not TableExists(cn, "locations") Then
                WriteLog("DB;-;Crea tabla;System.locations", False)
                cm.CommandText = "CREATE TABLE locations (id INTEGER PRIMARY KEY NOT NULL, " & _
                    "client_id INTEGER NOT NULL, name TEXT NOT NULL,status TINYINT NOT NULL, " & _
                    "date_mod DATETIME NOT NULL, user_mod TEXT NOT NULL)"
                cm.ExecuteNonQuery()

            End If

            If Not TableExists(cn, "econgroups") Then
                WriteLog("DB;-;Crea tabla;System.econgroups", False)
                cm.CommandText = "CREATE TABLE econgroups (id INTEGER PRIMARY KEY NOT NULL, " & _
                    "name TEXT NOT NULL,status TINYINT NOT NULL, " & _
                    "date_mod DATETIME NOT NULL, user_mod TEXT NOT NULL)"
                cm.ExecuteNonQuery()

            End If

            cm.Dispose()
            cm = Nothing

        Catch excpt As Exception

            ' Any failure skips the remaining steps, while tables already created stay. Every step
            ' checks TableExists, so the next start resumes at the first missing table.
            WriteLog("DB;-;Crea archivo;Error 10: falló la creación de la base de sistema: " & excpt.Message, False)

        End Try

        ' The connection is closed on both paths; cm is disposed only when every step succeeded.
        cn.Close()
        cn = Nothing

    End Sub

    ''' <summary>
    ''' Crea la estructura de la base de datos del cliente
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CreateClientDatabase()

        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand

        ' Crea el archivo si no existe
        If Dir(My.Settings.clientDbFullPath.Trim, FileAttribute.Normal) = "" Then
            ' File creation runs outside the Try, so a failure to create the file reaches the
            ' caller instead of being logged as Error 11.
            WriteLog("DB;-;Crea archivo;" & My.Settings.clientDbFullPath.Trim, False)
            SQLiteConnection.CreateFile(My.Settings.clientDbFullPath.Trim)
            WriteLog("DB;-;Crea archivo;Archivo creado correctamente", False)
        End If

        Try

            cn.ConnectionString = GetConnectionString("Client")
            cn.Open()

            cm = cn.CreateCommand
            cm.CommandType = CommandType.Text

            'Tabla de Contadores
            If Not TableExists(cn, "counters") Then
                WriteLog("DB;-;Crea tabla;Client.counters", False)
                ' readdate is always written by datetime('now','localtime'), giving local
                ' 'YYYY-MM-DD HH:MM:SS' text. The purge, the same-day lookups and the duplicate
                ' window all compare against that format.
                cm.CommandText = "CREATE TABLE counters (id INTEGER PRIMARY KEY NOT NULL, " & _
                    "econgroup_id INTEGER NOT NULL, client_id INTEGER NOT NULL, " & _
                    "serialnumber TEXT NOT NULL, readdate DATETIME NOT NULL, " & _
                    "counterclass_id INTEGER NOT NULL, readvalue INTEGER NOT NULL, " & _
                    "ip TEXT NOT NULL, model TEXT NOT NULL, details TEXT NOT NULL)"
                cm.ExecuteNonQuery()

            End If

            'Tabla de Insumos, que graba SaveSupplies
            If Not TableExists(cn, "supplies") Then
                WriteLog("DB;-;Crea tabla;Client.supplies", False)
                cm.CommandText = "CREATE TABLE supplies (id INTEGER PRIMARY KEY NOT NULL, " & _
                    "econgroup_id INTEGER NOT NULL, client_id INTEGER NOT NULL, " & _
                    "serialnumber TEXT NOT NULL, readdate DATETIME NOT NULL, " & _
                    "counterclass_id INTEGER NOT NULL, readvalue INTEGER NOT NULL, " & _
                    "ip TEXT NOT NULL, model TEXT NOT NULL, oid TEXT NOT NULL)"
                cm.ExecuteNonQuery()
            End If

            ' Control de versión
            If Not TableExists(cn, "control") Then
                WriteLog("DB;-;Crea tabla;Client.control", False)
                ' Holds a single row with id 1, written by UpdateVersion.
                cm.CommandText = "CREATE TABLE control (id INTEGER PRIMARY KEY NOT NULL, " & _
                    "version TEXT NOT NULL, ip TEXT,hostname TEXT,so TEXT, fecha_version DATETIME NOT NULL,sqlite_version TEXT)"
                cm.ExecuteNonQuery()

            End If

            ' Valor de OIDs
            'Punto de Medición (estructura)
            If Not TableExists(cn, "valorOid") Then
                WriteLog("DB;-;Crea tabla;Client.valorOid", False)
                ' The composite key allows one value per machine and OID. SaveValorOid updates
                ' that row in place, so no history builds up.
                cm.CommandText = "CREATE TABLE valorOid(stc_machines_id      integer NOT NULL, " & _
                    "stc_oids_id          integer NOT NULL, ip                text, valor                text, " & _
                    "timestamp            integer, CONSTRAINT PK_valorOid PRIMARY KEY ( stc_machines_id, stc_oids_id ))"
                cm.ExecuteNonQuery()
            End If

            cm.Dispose()
            cm = Nothing

        Catch excpt As Exception

            WriteLog("DB;-;Crea archivo;Error 11: falló la creación de la base del cliente: " & excpt.Message, False)

        End Try

        cn.Close()
        cn = Nothing

    End Sub

    ''' <summary>
    ''' Crea la estructura de la base de datos de insumos
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CreateMonitorInsumosDatabase()

        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand

        ' Crea el archivo si no existe
        If Dir(My.Settings.insumosDbFullPath.Trim, FileAttribute.Normal) = "" Then
            ' Same valorOid layout as the Client database. SaveValorOid and PurgeOldRecords work
            ' on the Client copy, not this one. As above, file creation is outside the Try.
            WriteLog("DB;-;Crea archivo;" & My.Settings.insumosDbFullPath.Trim, False)
            SQLiteConnection.CreateFile(My.Settings.insumosDbFullPath.Trim)
            WriteLog("DB;-;Crea archivo;Archivo creado correctamente", False)
        End If

        Try

            cn.ConnectionString = GetConnectionString("Insumos")
            cn.Open()

            cm = cn.CreateCommand
            cm.CommandType = CommandType.Text

            ' Valor de OIDs
            ' Punto de Medición (estructura)
            If Not TableExists(cn, "valorOid") Then
                WriteLog("DB;-;Crea tabla;Insumos.valorOid", False)
                cm.CommandText = "CREATE TABLE valorOid(stc_machines_id      integer NOT NULL, " & _
                    "stc_oids_id          integer NOT NULL, ip                text, valor                text, " & _
                    "timestamp            integer, CONSTRAINT PK_valorOid PRIMARY KEY ( stc_machines_id, stc_oids_id ))"
                cm.ExecuteNonQuery()
            End If

            cm.Dispose()
            cm = Nothing

        Catch excpt As Exception

            WriteLog("DB;-;Crea archivo;Error 11: falló la creación de la base de Insumos: " & excpt.Message, False)

        End Try

        cn.Close()
        cn = Nothing

    End Sub


    ''' <summary>
    ''' Elimina los contadores con una antigüedad superior a la indicada en la configuración
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PurgeOldRecords()

        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand

        Try

            cn.ConnectionString = GetConnectionString("Client")
            cn.Open()

            cm = cn.CreateCommand
            cm.CommandType = CommandType.Text

            WriteLog("DB;-;Elimina lecturas antiguas", False)

            ' A purgeDays value outside 1 to 29 falls back to 30, so counters are never kept
            ' longer than 30 days.
            If My.Settings.purgeDays >= 30 Or My.Settings.purgeDays <= 0 Then
                ' readdate holds local 'YYYY-MM-DD HH:MM:SS' text and is compared with a bare
                ' 'yyyy-MM-dd' built from local Now(). Example: purgeDays 7 deletes readings dated
                ' before the day seven days back. A reading at 08:00 on that day sorts after the
                ' bare date and is kept.
                cm.CommandText = "DELETE FROM counters WHERE readdate < '" & Now().AddDays(-30).ToString("yyyy-MM-dd") & "'"
                WriteLog("DB;-;Elimina lecturas antiguas;Se eliminan los contadores de mas de 30 dias", False)
            Else
                cm.CommandText = "DELETE FROM counters WHERE readdate < '" & Now().AddDays(-My.Settings.purgeDays).ToString("yyyy-MM-dd") & "'"
                WriteLog("DB;-;Elimina lecturas antiguas;Se eliminan los contadores de mas de " & My.Settings.purgeDays & " dias", False)
            End If


            cm.CommandTimeout = 60
            cm.ExecuteNonQuery()

        Catch excpt As Exception

            WriteLog("DB;-;Elimina lecturas antiguas;Error 12: falló la eliminación de contadores preexistentes en la base del cliente: " & excpt.Message, False)

        End Try

        Try

            ' When supplies is "1", every row of valorOid in the Client database is deleted,
            ' whatever its age. The valorOid table in the Insumos database is not touched here.
            If My.Settings.supplies.Trim = "1" Then

                ' Closing first lets Open run again whether or not the first block left the
                ' connection open. Opening a connection that is already open raises.
                cn.Close()

                cn.ConnectionString = GetConnectionString("Client")
                cn.Open()

                cm = cn.CreateCommand
                cm.CommandType = CommandType.Text
                cm.CommandText = "DELETE FROM valorOid;"
                WriteLog("DB;-;Elimina lecturas antiguas de insumos;", False)

                cm.CommandTimeout = 60
                cm.ExecuteNonQuery()

            End If

        Catch excpt As Exception

            WriteLog("DB;-;Elimina lecturas antiguas de insumos;Error 12: falló la eliminación de insumos: " & excpt.Message, False)

        End Try

        cm?.Dispose()
        cm = Nothing

        cn.Close()
        cn = Nothing

    End Sub

    ''' <summary>
    ''' Runs the same age-based purge of counters as PurgeOldRecords, with the same 30-day fallback,
    ''' and leaves valorOid alone.
    ''' </summary>
    Public Sub consolidarUltimaLectura()

        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand

        Try

            cn.ConnectionString = GetConnectionString("Client")
            cn.Open()

            cm = cn.CreateCommand
            cm.CommandType = CommandType.Text

            WriteLog("DB;-;Elimina lecturas antiguas", False)

            If My.Settings.purgeDays >= 30 Or My.Settings.purgeDays <= 0 Then
                cm.CommandText = "DELETE FROM counters WHERE readdate < '" & Now().AddDays(-30).ToString("yyyy-MM-dd") & "'"
                WriteLog("DB;-;Elimina lecturas antiguas;Se eliminan los contadores de mas de 30 dias", False)
            Else
                cm.CommandText = "DELETE FROM counters WHERE readdate < '" & Now().AddDays(-My.Settings.purgeDays).ToString("yyyy-MM-dd") & "'"
                WriteLog("DB;-;Elimina lecturas antiguas;Se eliminan los contadores de mas de " & My.Settings.purgeDays & " dias", False)
            End If


            cm.CommandTimeout = 60
            cm.ExecuteNonQuery()

            cm.Dispose()
            cm = Nothing

        Catch excpt As Exception

            WriteLog("DB;-;Elimina lecturas antiguas;Error 12: falló la eliminación de contadores preexistentes en la base del cliente: " & excpt.Message, False)

        End Try

        cn.Close()
        cn = Nothing

    End Sub

    ''' <summary>
    ''' Verifica la existencia de un equipo por el número de serie proporcionado. 
    ''' </summary>
    ''' <returns>
    ''' Verdadero (True) si el equipo existe en la base.
    ''' Falso (False) si el equipo no existe en la base.
    ''' </returns>
    ''' <remarks></remarks>
    Public Function DeviceExists(ByVal SN As String) As Boolean

        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand ' Objeto SQLiteCommand para realizar la operación 
        Dim rs As SQLiteDataReader
        Dim Existe As Boolean = False ' Indica no existencia del equipo por default

        ' The connection opens outside any Try, so database errors propagate to the caller. The
        ' serial number must match exactly.
        cn.ConnectionString = GetConnectionString("System")
        cn.Open()

        cm = cn.CreateCommand()
        cm.CommandType = CommandType.Text

        cm.CommandText = "Select serialnumber From machines WHERE serialnumber = " & SQLStr(SN)

        rs = cm.ExecuteReader()
        If rs.Read Then
            If Not rs.Item("serialnumber") Is Nothing Then ' El equipo existe
                Existe = True
            End If
        End If

        rs.Close()

        cm.Dispose()
        cm = Nothing

        cn.Close()
        cn = Nothing

        DeviceExists = Existe

    End Function

    ''' <summary>
    ''' Devuelve la fecha de la última actualización de un equipo determinado
    ''' </summary>
    ''' <param name="SN">Número de serie del equipo </param>
    ''' <returns>
    ''' Fecha de última actualización, o 01/01/1900 si no se encontró.
    ''' </returns>
    ''' <remarks></remarks>
    Public Function GetLastCheck(ByVal SN As String) As Date

        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand ' Objeto SQLiteCommand para realizar la operación
        Dim rs As SQLiteDataReader ' Data reader para la búsqueda
        Dim FecUlt As Date = CDate("1900-01-01 00:00") ' Fecha de última actualización

        cn.ConnectionString = GetConnectionString("Client")
        cn.Open()

        cm = cn.CreateCommand()
        cm.CommandType = CommandType.Text

        cm.CommandText = "Select readdate as Ultima From counters WHERE serialnumber = " & SQLStr(SN) & _
            " ORDER BY readdate DESC LIMIT 0,1"

        ' readdate text sorts chronologically, so DESC with LIMIT 0,1 (offset 0, one row) yields
        ' the latest reading. With no reading, the 1900-01-01 default is returned.
        rs = cm.ExecuteReader()
        If rs.Read Then
            If Not rs.Item("Ultima") Is Nothing Then ' El equipo existe
                FecUlt = CDate(rs.Item("Ultima"))
            End If
        End If

        rs.Close()

        cm.Dispose()
        cm = Nothing

        cn.Close()
        cn = Nothing

        GetLastCheck = FecUlt

    End Function

    ''' <summary>
    ''' Devuelve una colección de OIDs, todos los OIDs de cierta clase (Con clase de retorno clsOid)
    ''' </summary>
    ''' <param name="TipoOID">ID de la Clase de OIDs</param>
    ''' <returns>
    ''' Colección de OIDs
    ''' </returns>
    ''' <remarks></remarks>
    Public Function GetOIDs(ByVal TipoOID As clsOid.tipoOid) As Collection

        Dim col As New Collection ' Colección con la que se va a trabajar
        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand ' Objeto SQLiteCommand para realizar la operación
        Dim rs As SQLiteDataReader ' Data reader para la búsqueda
        Dim cntDev As clsOid 'Contadores devueltos

        cn.ConnectionString = GetConnectionString("System")
        cn.Open()

        cm = cn.CreateCommand()
        cm.CommandType = CommandType.Text

        ' TipoOID is an enum. Its numeric value goes in quoted and must equal an oidclasses.id, 0
        ' to 9 as seeded.
        cm.CommandText = "SELECT * FROM oids WHERE oidclass_id = " & SQLStr(TipoOID) & " ORDER BY orden"

        rs = cm.ExecuteReader()

        While rs.Read
            If Not rs.Item("oid") Is Nothing Then ' Si existió al menos uno

                ' The factor is fixed at 1 for class-wide OIDs; per-article factors come only from
                ' consultas.
                cntDev = New clsOid(CLng(rs.Item("id")), CStr(rs.Item("oid")), CStr(rs.Item("name")), 1, TipoOID)
                col.Add(cntDev)

            End If
        End While

        rs.Close()

        cm.Dispose()
        cm = Nothing

        cn.Close()
        cn = Nothing

        GetOIDs = col

    End Function

    ''' <summary>
    ''' Obtiene una colección de OIDs para una marca y modelo específico
    ''' </summary>
    ''' <param name="IdClaseContador">ID de clase de OID de contadores</param>
    ''' <returns>Colección de OIDs devueltos</returns>
    ''' <remarks></remarks>
    Public Function GetSpecificOIDs(ByVal IdClaseContador As Long, ByVal maquina As clsMaquina) As Collection

        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand ' Objeto SQLiteCommand para realizar la operación 
        Dim rs As SQLiteDataReader ' Data reader para la búsqueda

        Dim col As New Collection ' Colección a devolver

        Dim cntDev As clsOid 'Contadores devueltos

        ' GetDevice returns ID 0 for an unknown serial number. Such a machine gets an empty
        ' collection without touching the database.
        If maquina.ID > 0 Then

            cn.ConnectionString = GetConnectionString("System")
            cn.Open()

            cm = cn.CreateCommand()
            cm.CommandType = CommandType.Text

            ' The LEFT JOIN plus "not c.oid_id is null" keeps only oids linked in consultas.
            ' counterclass_id, article_id and duplex are consultas columns. An oid appears once
            ' per matching consultas row, ordered by oids.Orden.
            cm.CommandText = "SELECT o.id as ID, o.oid as OID, o.name as Descripcion, c.factor as Factor FROM oids o " & _
                "LEFT JOIN consultas c ON c.oid_id = o.id WHERE not c.oid_id is null " & _
                " AND counterclass_id = " & SQLStr(IdClaseContador) & " AND article_id = " & SQLStr(maquina.idArticulo) & _
                " AND duplex = " & SQLBool(maquina.Duplex) & " ORDER BY o.orden"

            rs = cm.ExecuteReader()

            While rs.Read
                If Not rs.Item("OID") Is Nothing Then ' Si existió al menos uno

                    cntDev = New clsOid(CLng(rs.Item("ID")), CStr(rs.Item("OID")), CStr(rs.Item("Descripcion")), CLng(rs.Item("Factor")), clsOid.tipoOid.toGenerico)
                    col.Add(cntDev)

                End If
            End While

            rs.Close()

            cm.Dispose()
            cm = Nothing

            cn.Close()
            cn = Nothing

        End If

        GetSpecificOIDs = col

    End Function

    ''' <summary>
    ''' Obtiene una colección de OIDs para sacar los niveles de toner
    ''' </summary>
    ''' <param name="maquina">Máquina a evaluar</param>
    ''' <returns>Colección de OIDs devueltos</returns>
    ''' <remarks></remarks>
    Public Function GetTonerLevelOIDs(ByVal maquina As clsMaquina) As Collection

        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand
        Dim rs As SQLiteDataReader

        Dim col As New Collection

        Dim cntDev As clsOid

        If maquina.ID > 0 Then

            cn.ConnectionString = GetConnectionString("System")
            cn.Open()

            cm = cn.CreateCommand()
            cm.CommandType = CommandType.Text

            ' Only class 7 OIDs linked to the article under counter class 50 are returned, and
            ' duplex is not filtered. Orden fills the factor position, so capacity rows carry 1
            ' and level rows carry 2.
            cm.CommandText = "SELECT o.id as ID, o.oid as OID, o.name as Descripcion, o.Orden as Tipo FROM oids o " & _
                "LEFT JOIN consultas c ON c.oid_id = o.id WHERE not c.oid_id is null AND o.oidclass_id=7 " & _
                " AND c.counterclass_id = " & SQLStr(50) & " AND c.article_id = " & SQLStr(maquina.idArticulo) & " ORDER BY o.orden"

            rs = cm.ExecuteReader()

            While rs.Read
                If Not rs.Item("OID") Is Nothing Then

                    cntDev = New clsOid(CLng(rs.Item("ID")), CStr(rs.Item("OID")), CStr(rs.Item("Descripcion")), CLng(rs.Item("Tipo")), clsOid.tipoOid.toGenerico)
                    col.Add(cntDev)

                End If
            End While

            rs.Close()

            cm.Dispose()
            cm = Nothing

            cn.Close()
            cn = Nothing

        End If

        GetTonerLevelOIDs = col

    End Function

    ''' <summary>
    ''' Obtiene una colección de OIDs para obtener datos de system
    ''' </summary>
    ''' <returns>Colección de OIDs devueltos</returns>
    ''' <remarks></remarks>
    Public Function GetSysDataOIDs(ByVal maquina As clsMaquina) As Collection

        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand
        Dim rs As SQLiteDataReader

        Dim col As New Collection

        Dim cntDev As clsOid

        If maquina.ID > 0 Then

            cn.ConnectionString = GetConnectionString("System")
            cn.Open()

            cm = cn.CreateCommand()
            cm.CommandType = CommandType.Text

            ' The machine only gates the query through ID > 0. The rows are every class 8 and 9
            ' OID, the same for every machine. With no ORDER BY, their order is not fixed.
            cm.CommandText = "SELECT o.id as ID, o.oid as OID, o.name as Descripcion, o.Orden as Tipo FROM oids o " & _
                "WHERE o.oidclass_id in (8,9) "

            rs = cm.ExecuteReader()

            While rs.Read
                If Not rs.Item("OID") Is Nothing Then

                    cntDev = New clsOid(CLng(rs.Item("ID")), CStr(rs.Item("OID")), CStr(rs.Item("Descripcion")), CLng(rs.Item("Tipo")), clsOid.tipoOid.toGenerico)
                    col.Add(cntDev)

                End If
            End While

            rs.Close()

            cm.Dispose()
            cm = Nothing

            cn.Close()
            cn = Nothing

        End If

        GetSysDataOIDs = col

    End Function

    ''' <summary>
    ''' Obtiene una colección de Clases de contadores asociadas a la máquina, devuelve una colección con los ID de clase
    ''' </summary>
    ''' <param name="maquina">Máquina a evaluar</param>
    ''' <returns>Colección de contadores</returns>
    ''' <remarks></remarks>
    Public Function GetClasesContadores(ByVal maquina As clsMaquina) As Collection

        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand 'objeto de comando
        Dim rs As SQLiteDataReader ' Data reader para la búsqueda
        Dim col As New Collection


        If maquina.ID > 0 Then

            cn.ConnectionString = GetConnectionString("System")
            cn.Open()

            cm = cn.CreateCommand()
            cm.CommandType = CommandType.Text

            ' Values are added as read, in ascending counterclass_id. A class linked twice in
            ' machine_counterclasses comes back twice.
            cm.CommandText = "SELECT counterclass_id FROM machine_counterclasses WHERE " & _
                "machine_id = " & SQLStr(maquina.ID) & " ORDER BY counterclass_id"

            rs = cm.ExecuteReader()

            While rs.Read
                If Not rs.Item("counterclass_id") Is Nothing Then
                    col.Add(rs.Item("counterclass_id"))
                End If
            End While

            rs.Close()

            cm.Dispose()
            cm = Nothing

            cn.Close()
            cn = Nothing

        End If

        GetClasesContadores = col

    End Function

    ''' <summary>
    ''' Graba la lectura de un contador para un equipo
    ''' </summary>
    ''' <param name="Maquina">Máquina a la que se le inserta la lectura</param>
    ''' <param name="IdClaseContador">Clase de contador (de enumerado clsOID) de contadores</param>
    ''' <remarks></remarks>
    Public Sub SaveCounter(ByVal Maquina As clsMaquina, ByVal IdClaseContador As Long, ByVal Counter As Long)

        ' eliminarDuplicados chooses the path: SaveCounterPatch with retries on exceptions, or the
        ' same-day insert-or-update below with retries on the affected-row count.
        If My.Settings.eliminarDuplicados Then

            Dim result As Boolean = True

            Dim cantidadReintentos As Integer = 0

            ' Retries only when SaveCounterPatch throws, up to My.Settings.reintentos attempts.
            ' Each failure waits a random 1000 to 5999 ms, because Random.Next excludes its upper
            ' bound. With reintentos at 0 or below the loop never runs, result stays True, and
            ' Error 16 is logged without any write being tried.
            While result And cantidadReintentos < My.Settings.reintentos
                Try
                    Call SaveCounterPatch(Maquina, IdClaseContador, Counter)
                    result = False
                Catch ex As Exception
                    Call WriteLog("DB;" & Maquina.IP & ";Persistiendo Lectura, Reintentos: " & cantidadReintentos & ";Error 15: falló la grabación en la base del cliente: " & ex.Message, False)
                    cantidadReintentos += 1
                    ' esperar algo random aca y seguir el loop
                    Dim rnd As New Random(DateTime.Now.Millisecond)
                    System.Threading.Thread.Sleep(rnd.Next(1000, 6000))

                End Try
            End While

            If result Then
                WriteLog("DB;" & Maquina.IP & ";Persistiendo Lectura, Reintentos: " & cantidadReintentos & ";Error 16: falló la grabación en la base del cliente", False)
            End If


        Else


            Dim cn As New SQLiteConnection
            Dim cm As SQLiteCommand
            Dim rs As SQLiteDataReader
            Dim cmt As String ' Comando para la grabación del valor del contador
            Dim msg As String ' Mensaje de error (si es que existe)

            Dim cantidad As Integer

            Try

                cn.ConnectionString = GetConnectionString("Client")
                cn.Open()

                cm = cn.CreateCommand()
                cm.CommandType = CommandType.Text

                ' Inserta si no existe el contador del día o actualiza el contador
                cm.CommandText = "SELECT serialnumber FROM counters WHERE econgroup_id = " & SQLStr(GetIdGrupoEmpresario().ToString) & " AND serialnumber = " & _
                    SQLStr(Maquina.SN) & " AND counterclass_id = " & SQLStr(IdClaseContador) & _
                    " AND date(readdate) = date('now','localtime')"

                ' Keeps one row per business group, serial number and counter class per local
                ' calendar day. The first reading of the day inserts. Later ones overwrite
                ' readvalue, ip, model and details and move readdate to the current local time.
                rs = cm.ExecuteReader()

                cantidad = 0

                If rs.Read Then ' El contador existe, es update
                    msg = "actualización"
                    cmt = "UPDATE counters SET readvalue = " & SQLStr(Counter) & ", ip = " & SQLStr(Maquina.IP) & _
                        ", model = " & SQLStr(Maquina.Model) & ", details = " & SQLStr(Maquina.Observaciones) & _
                        ",  readdate = datetime('now','localtime') " & _
                        " WHERE econgroup_id =" & SQLStr(GetIdGrupoEmpresario().ToString) & " AND serialnumber = " & _
                        SQLStr(Maquina.SN) & " AND counterclass_id = " & _
                        SQLStr(IdClaseContador) & _
                        " AND date(readdate) = date('now','localtime')"
                Else ' No existe, inserto
                    msg = "alta"
                    cmt = "INSERT INTO counters (econgroup_id, client_id, serialnumber, readdate, " & _
                        "counterclass_id, readvalue, ip, model, details) VALUES (" & _
                        SQLStr(GetIdGrupoEmpresario().ToString) & "," & SQLStr(Maquina.idEmpresa) & "," & SQLStr(Maquina.SN) & _
                        ",datetime('now','localtime')," & _
                        SQLStr(IdClaseContador) & "," & SQLStr(Counter) & "," & SQLStr(Maquina.IP) & "," & SQLStr(Maquina.Model) & _
                        "," & SQLStr(Maquina.Observaciones) & ")"

                End If

                rs.Close()

                cm.CommandText = cmt
                cm.CommandTimeout = 360 'trescientos sesenta segundos de espera

                Dim result As Boolean = True
                Dim cantidadReintentos As Integer = 0

                ' Only exactly one affected row ends the loop. Zero rows, or several (for instance
                ' two same-day rows hit by the UPDATE), cause a pause of 100 to 999 ms and a rerun
                ' of the same statement, up to reintentos times.
                While result And cantidadReintentos < My.Settings.reintentos

                    cantidad = cm.ExecuteNonQuery()

                    If cantidad = 1 Then

                        result = False
                        WriteLog("DB;" & Maquina.IP & ";Persistiendo Lectura;" & ";Clase:" & IdClaseContador & ";Valor:" & Counter.ToString & ";" & Maquina.SN & ";" & msg, False)

                    Else

                        Dim rnd As New Random(DateTime.Now.Millisecond)
                        System.Threading.Thread.Sleep(rnd.Next(100, 1000))

                        WriteLog("DB;" & Maquina.IP & ";Thread Sleeping;" & ";Clase:" & IdClaseContador & ";Valor:" & Counter.ToString & ";" & Maquina.SN & ";" & msg, False)

                    End If

                    cantidadReintentos += 1
                End While


                ' cantidad holds the affected-row count of the last attempt and is logged under
                ' the "SQLite Code" label.
                If result And cantidadReintentos = My.Settings.reintentos Then
                    WriteLog("DB;" & Maquina.IP & ";Persistiendo Lectura;" & ";Clase:" & IdClaseContador & ";Valor:" & Counter.ToString & ";" & Maquina.SN & ";" & msg, False)
                    WriteLog("DB;" & Maquina.IP & ";Persistiendo Lectura;" & "Error evitable SQLite Code " & cantidad & " cantidadReintentos: " & cantidadReintentos & "falló la grabación en la base del cliente:  (" & cm.CommandText & ")", False)
                End If

            Catch excpt As Exception

                ' Errors on this path are logged and not rethrown, so the caller cannot tell a
                ' failed write from a saved one.
                WriteLog("DB;" & Maquina.IP & ";Persistiendo Lectura;Error 13: falló la grabación en la basde del cliente: " & excpt.Message & " (" & cm?.CommandText & ")", False)

            End Try

            cm?.Dispose()
            cm = Nothing

            ' Si la conexión se encuentra aun abierta, la cierro
            If cn.State = ConnectionState.Open Then cn.Close()
            cn = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Graba la lectura de un contador para un equipo, eliminando las lecturas duplicadas recientes
    ''' </summary>
    ''' <param name="Maquina">Máquina a la que se le inserta la lectura</param>
    ''' <param name="IdClaseContador">Clase de contador (de enumerado clsOID) de contadores</param>
    ''' <remarks></remarks>
    Public Sub SaveCounterPatch(ByVal Maquina As clsMaquina, ByVal IdClaseContador As Long, ByVal Counter As Long)

        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand
        Dim rs As SQLiteDataReader
        Dim cmt As String ' Comando para la grabación del valor del contador
        Dim msg As String ' Mensaje de error (si es que existe)
        Dim cantidad As Integer
        Dim cantidadReintentos As Integer = 0


        Try
            cn.ConnectionString = GetConnectionString("Client")
            cn.Open()


            cm = cn.CreateCommand()
            cm.CommandType = CommandType.Text

            ' Busca una lectura con el mismo valor dentro del tiempo entre duplicados
            cm.CommandText = "SELECT serialnumber FROM counters WHERE econgroup_id = " & SQLStr(GetIdGrupoEmpresario().ToString) &
            " AND readvalue = " & SQLStr(Counter) & " AND counterclass_id = " & SQLStr(IdClaseContador) & " AND serialnumber = @serialnumber" &
            " AND datetime(readdate)>datetime('now','localtime','-" & My.Settings.tiempoEntreDuplicados & " minutes')"
            cm.Parameters.AddWithValue("@serialnumber", Trim(Maquina.SN))

            ' The duplicate search matches on group, value, counter class and serial number, so a
            ' same-valued reading of another machine in the group does not count.
            ' Example: with tiempoEntreDuplicados at 10, rows whose readdate is later than local
            ' now minus 10 minutes are matched.
            rs = cm.ExecuteReader()

            ' When a duplicate is found, the matching rows are deleted and the new reading is not
            ' inserted. Two identical readings inside the window therefore leave no row for that
            ' value.
            If rs.Read Then ' Existe un duplicado, se elimina
                msg = "deleteDuplicados"
                cmt = "DELETE FROM counters WHERE econgroup_id = " & SQLStr(GetIdGrupoEmpresario().ToString) &
                     " AND readvalue = " & SQLStr(Counter) & " AND counterclass_id = " & SQLStr(IdClaseContador) & " AND serialnumber = @serialnumber" &
                     " AND datetime(readdate)>datetime('now','localtime','-" & My.Settings.tiempoEntreDuplicados & " minutes')"
            Else ' No existe, inserto
                msg = "alta"
                cmt = "INSERT INTO counters (econgroup_id, client_id, serialnumber, readdate, " & _
                    "counterclass_id, readvalue, ip, model, details) VALUES (" & _
                    SQLStr(GetIdGrupoEmpresario().ToString) & "," & SQLStr(Maquina.idEmpresa) & "," & SQLStr(Maquina.SN) & _
                    ",datetime('now','localtime')," & _
                    SQLStr(IdClaseContador) & "," & SQLStr(Counter) & "," & SQLStr(Maquina.IP) & "," & SQLStr(Maquina.Model) & _
                    "," & SQLStr(Maquina.Observaciones) & ")"

            End If

            rs.Close()

            cm.CommandText = cmt
            cm.CommandTimeout = 360 'trescientos sesenta segundos de espera

            Dim result As Boolean = True

            cantidadReintentos = 0
            cantidad = 0

            ' Success means exactly one affected row. Example: a DELETE that removes two rows
            ' counts as a failure. Each rerun then removes zero, so every try sleeps 1000 to 5999
            ' ms and the loop ends with Error 14 after reintentos attempts.
            While result And cantidadReintentos < My.Settings.reintentos
                cantidad = cm.ExecuteNonQuery()
                If cantidad <> 1 Then

                Else

                    result = False
                    WriteLog("DB;" & Maquina.IP & ";Lectura;" & ";Clase:" & IdClaseContador & ";Valor:" & Counter.ToString & ";" & Maquina.SN & ";" & msg, False)
                End If

                If result Then
                    Dim rnd As New Random(DateTime.Now.Millisecond)
                    System.Threading.Thread.Sleep(rnd.Next(1000, 6000))
                    WriteLog("DB;" & Maquina.IP & ";Thread Sleeping;" & ";Clase:" & IdClaseContador & ";Valor:" & Counter.ToString & ";" & Maquina.SN & ";" & msg, False)
                End If

                cantidadReintentos += 1
            End While

            ' cantidadReintentos equals reintentos here only when every attempt ran and none
            ' affected exactly one row.
            If result And cantidadReintentos = My.Settings.reintentos Then
                WriteLog("DB;" & Maquina.IP & ";Persistiendo Lectura;Error 14 SQLite Code " & cantidad & "excedio la cantidad de reintentos: " & cantidadReintentos & ", falló la grabación en la base del cliente:  (" & cm.CommandText & ")", False)
            End If

        Catch excpt As Exception

            WriteLog("DB;" & Maquina.IP & ";Persistiendo Lectura, Reintentos: " & cantidadReintentos & ";Error 13: falló la grabación en la basde del cliente: " & excpt.Message & " (" & cm?.CommandText & ")", False)
            ' This rethrow is the only way SaveCounter's retry loop learns of a failure. Without
            ' it, a failed write would end that loop as if it had succeeded.
            cn.Close()
            Throw New Exception("DB;" & Maquina.IP & ";Persistiendo Lectura, Reintentos: " & cantidadReintentos & ";Error 13: falló la grabación en la basde del cliente: " & excpt.Message & " (" & cm?.CommandText & ")")

        End Try

        cm.Dispose()
        cm = Nothing

        ' Si la conexión se encuentra aun abierta, la cierro
        If cn.State = ConnectionState.Open Then cn.Close()
        cn = Nothing


    End Sub

    ''' <summary>
    ''' Graba el nivel de un insumo para un equipo
    ''' </summary>
    ''' <param name="Maquina">Máquina a la que se le inserta la lectura</param>
    ''' <param name="Oid">OID</param>
    ''' <remarks></remarks>
    Public Sub SaveSupplies(ByVal Maquina As clsMaquina, ByVal Oid As String, ByVal Level As Long)

        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand
        Dim rs As SQLiteDataReader
        Dim cmt As String ' Comando para la grabación del valor del contador
        Dim msg As String ' Mensaje de error (si es que existe)
        Dim tr As SQLiteTransaction

        Try

            cn.ConnectionString = GetConnectionString("Client")
            cn.Open()

            cm = cn.CreateCommand()
            cm.CommandType = CommandType.Text

            ' The lookup and the write share one transaction and commit together; the Catch rolls
            ' back on failure. tr stays Nothing if Open fails, which the IsNothing check covers.
            tr = cn.BeginTransaction()
            cm.Transaction = tr

            ' Inserta si no existe el contador del día o actualiza el contador
            cm.CommandText = "SELECT serialnumber FROM supplies WHERE econgroup_id = " & SQLStr(GetIdGrupoEmpresario().ToString) & " AND serialnumber = " & _
                SQLStr(Maquina.SN) & " AND counterclass_id = " & SQLStr(50) & " AND oid = " & SQLStr(Oid) & _
                " AND date(readdate) = date('now','localtime')"

            ' The counter class is fixed at 50. The lookup keys on group, serial number, OID and
            ' local day.
            rs = cm.ExecuteReader()

            If rs.Read Then ' El contador para ese OID y Counterclass existe, es update
                msg = "actualizaciónSupplies"
                cmt = "UPDATE supplies SET readvalue = " & SQLStr(Level) & ", ip = " & SQLStr(Maquina.IP) & _
                    ", model = " & SQLStr(Maquina.Model) & ", oid = " & SQLStr(Oid) & _
                    ",  readdate = datetime('now','localtime') " & _
                    " WHERE econgroup_id =" & SQLStr(GetIdGrupoEmpresario().ToString) & " AND serialnumber = " & _
                    SQLStr(Maquina.SN) & " AND counterclass_id = " & _
                    SQLStr(50) & " AND oid = @oid" & _
                    " AND date(readdate) = date('now','localtime')"
                cm.Parameters.AddWithValue("@oid", Trim(Oid))
            Else ' No existe, inserto
                msg = "altaSupplies"
                cmt = "INSERT INTO supplies (econgroup_id, client_id, serialnumber, readdate, " & _
                    "counterclass_id, readvalue, ip, model, oid) VALUES (" & _
                    SQLStr(GetIdGrupoEmpresario().ToString) & "," & SQLStr(Maquina.idEmpresa) & "," & SQLStr(Maquina.SN) & _
                    ",datetime('now','localtime')," & _
                    SQLStr(50) & "," & SQLStr(Level) & "," & SQLStr(Maquina.IP) & "," & SQLStr(Maquina.Model) & _
                    "," & SQLStr(Oid) & ")"
            End If

            rs.Close()

            cm.CommandText = cmt
            cm.CommandTimeout = 360 'trescientos sesenta segundos de espera

            cm.ExecuteNonQuery()
            tr.Commit()

            WriteLog("DB;" & Maquina.IP & ";Persistiendo Lectura;" & ";Oid:" & Oid & ";Valor:" & Level.ToString & ";" & Maquina.SN & ";" & msg, False)

        Catch excpt As Exception

            WriteLog("DB;" & Maquina.IP & ";Persistiendo Lectura;Error 13: falló la grabación en la basde del cliente: " & excpt.Message & " (" & cm?.CommandText & ")", False)
            If Not IsNothing(tr) Then tr.Rollback()

        End Try

        cm?.Dispose()
        cm = Nothing

        ' Si la conexión se encuentra aun abierta, la cierro
        If cn.State = ConnectionState.Open Then cn.Close()
        cn = Nothing

    End Sub

    ''' <summary>
    ''' Graba el valor de un OID para un equipo
    ''' </summary>
    ''' <param name="Maquina">Máquina a la que se le actualiza o inserta el valorOid</param>
    ''' <param name="OidId">OID</param>
    ''' <remarks></remarks>
    Public Sub SaveValorOid(ByVal Maquina As clsMaquina, ByVal OidId As String, ByVal valor As String)

        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand
        Dim rs As SQLiteDataReader
        Dim cmt As String ' Comando para la grabación del valor del contador
        Dim msg As String ' Mensaje de error (si es que existe)
        Dim tr As SQLiteTransaction

        Try

            cn.ConnectionString = GetConnectionString("Client")
            cn.Open()

            cm = cn.CreateCommand()
            cm.CommandType = CommandType.Text

            ' Writes to valorOid in the Client database.
            tr = cn.BeginTransaction()
            cm.Transaction = tr

            ' Inserta si no existe el valor del OID o lo actualiza
            cm.CommandText = "SELECT stc_machines_Id FROM valorOid WHERE stc_machines_id = " & SQLStr(Maquina.ID) & _
                " AND stc_oids_id = " & SQLStr(OidId)

            ' OidId arrives as text and is stored in an integer column. SQLite stores numeric text
            ' there as an integer.
            rs = cm.ExecuteReader()

            If rs.Read Then ' El contador existe y se actualiza
                msg = "actualizaciónSupplies"
                ' timestamp is strftime('%s','now'), seconds since the Unix epoch in UTC, unlike
                ' the local-time readdate values elsewhere.
                cmt = "UPDATE valorOid SET valor = " & SQLStr(valor) & ", stc_oids_id = " & SQLStr(OidId) & ",  ip = " & SQLStr(Maquina.IP) & _
                    ",  timestamp = strftime('%s','now') " & _
                    " WHERE stc_machines_id = " & SQLStr(Maquina.ID) & " AND stc_oids_Id = " & SQLStr(OidId)
            Else ' No existe, insertar
                msg = "altaSupplies"
                cmt = "INSERT INTO valorOid (stc_machines_id,stc_oids_id,ip, valor,timestamp) VALUES (" & _
                    SQLStr(Maquina.ID) & "," & SQLStr(OidId) & "," & SQLStr(Maquina.IP) & _
                    "," & SQLStr(valor) & ", strftime('%s','now'))"
            End If

            rs.Close()

            cm.CommandText = cmt
            cm.CommandTimeout = 360 'trescientos sesenta segundos de espera

            cm.ExecuteNonQuery()
            tr.Commit()

            WriteLog("DB;" & Maquina.IP & ";Persistiendo Lectura;" & ";OidId:" & OidId & ";Valor:" & valor & ";" & Maquina.SN & ";" & msg, False)

        Catch excpt As Exception

            WriteLog("DB;" & Maquina.IP & ";Persistiendo Lectura;Error 13: falló la grabación en la basde del cliente: " & excpt.Message & " (" & cm?.CommandText & ")", False)
            If Not IsNothing(tr) Then tr.Rollback()

        End Try

        cm?.Dispose()
        cm = Nothing

        ' Si la conexión se encuentra aun abierta, la cierro
        If cn.State = ConnectionState.Open Then cn.Close()
        cn = Nothing

    End Sub

    ''' <summary>
    ''' Crea o actualiza la versión utilizada en el campo correspondiente
    ''' </summary>
    ''' <param name="Version">Cadena de versión</param>
    ''' <remarks></remarks>
    Public Sub UpdateVersion(ByVal Version As String)

        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand
        Dim rs As SQLiteDataReader
        Dim cmt As String ' Comando para la grabación de la versión

        ' The connection opens outside the Try, so a failure to open reaches the caller.
        cn.ConnectionString = GetConnectionString("Client")
        cn.Open()

        cm = cn.CreateCommand()
        cm.CommandType = CommandType.Text

        Try

            ' A resolution failure in Dns.GetHostEntry lands in the Catch, so the control row is
            ' not written on that run.
            Dim hostname As String = System.Environment.MachineName

            ' SO
            Dim myOS As String = My.Computer.Info.OSFullName

            ' Direcciones IP locales
            Dim host As System.Net.IPHostEntry = Dns.GetHostEntry(Environment.MachineName)

            ' Enumera las direcciones IPv4
            Dim IP As String = ""
            ' Only IPv4 addresses are kept, joined by semicolons in the order GetHostEntry returns
            ' them. Two adapters give "a.b.c.d;e.f.g.h".
            For Each address As System.Net.IPAddress In host.AddressList
                If address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    If IP.Length > 0 Then
                        IP += ";" + address.ToString()
                    Else
                        IP = address.ToString()
                    End If
                End If
            Next

            'SQLIte version. Esto hay que hacerlo desde una consulta sql
            cm.CommandText = "SELECT sqlite_version()"

            rs = cm.ExecuteReader()

            Dim sqlite_ver As String = "desconocida"

            If rs.Read Then
                ' The result column is named after the expression, "sqlite_version()".
                sqlite_ver = Trim(rs.Item("sqlite_version()"))
            End If

            rs.Close()


            ' Inserta si no existe el registro de control
            ' la version de la base
            cm.CommandText = "SELECT id FROM control WHERE id = 1"

            ' control holds at most one row, always id 1, so the insert runs only on the first
            ' call.
            rs = cm.ExecuteReader()

            If rs.Read Then ' La versión existe, update
                cmt = "UPDATE control SET version = " & SQLStr(Version) & ", fecha_version = datetime('now','localtime'), " & _
                    " ip = " & SQLStr(IP) & _
                    ", hostname = " & SQLStr(hostname) & _
                    ", so = " & SQLStr(myOS) & _
                    ", sqlite_version = " & SQLStr(sqlite_ver) & _
                    " WHERE id = 1"
            Else ' No existe, inserto con ID = 1
                cmt = "INSERT INTO control (id, version,ip,hostname,so,fecha_version,sqlite_version) VALUES (" & _
                    SQLStr("1") & "," & SQLStr(Version) & "," & SQLStr(IP) & "," & SQLStr(hostname) & _
                    "," & SQLStr(myOS) & ",datetime('now','localtime')" & _
                    "," & SQLStr(sqlite_ver) & ")"
            End If

            rs.Close()

            cm.CommandText = cmt
            cm.CommandTimeout = 30 'treinta segundos de espera

            cm.ExecuteNonQuery()
            WriteLog("DB;CONTROL;Actualizando versión;Versión:" & Version, False)

        Catch excpt As Exception

            WriteLog("DB;CONTROL;Actualizando versión;Error 13: falló la grabación en la basde del cliente: " & excpt.Message & " (" & cm.CommandText & ")", False)

        End Try

        cm.Dispose()
        cm = Nothing

        ' Si la conexión se encuentra aun abierta, la cierro
        If cn.State = ConnectionState.Open Then cn.Close()
        cn = Nothing

    End Sub

    ''' <summary>
    ''' Devuelve un dispositivo a partir de su número de serie
    ''' </summary>
    ''' <param name="SN">Número de serie</param>
    ''' <returns>la clase devuelta (clsMaquina)</returns>
    ''' <remarks></remarks>
    Function GetDevice(ByVal SN As String) As clsMaquina

        Dim cn As New SQLiteConnection
        Dim cm As SQLiteCommand ' Objeto SQLiteCommand para realizar la operación 
        Dim rs As SQLiteDataReader ' Data reader para la búsqueda

        ' An unmatched serial number returns this object with ID 0 and the given SN. The ID > 0
        ' guards in the Get* functions rely on that.
        Dim maq As New clsMaquina(0, SN)

        cn.ConnectionString = GetConnectionString("System")
        cn.Open()

        cm = cn.CreateCommand()
        cm.CommandType = CommandType.Text

        cm.CommandText = "SELECT m.id as Id, m.serialnumber as SN, m.article_id as idArticulo, c.econgroup_id as idGrupoEmpresario, " & _
            "m.client_id as idEmpresa, m.ip as IP, m.ipmask as Mask, m.gateway as Gateway, b.name as Marca, a.name as Modelo, m.status as Estado " & _
            "FROM machines m " & _
            "LEFT JOIN clients c ON c.id = m.client_id LEFT JOIN articles a ON a.id = m.article_id " & _
            "LEFT JOIN brands b ON b.id = a.brand_id " & _
            "WHERE serialnumber = " & SQLStr(SN)


        ' The LEFT JOINs keep the machine when its client, article or brand row is missing. Those
        ' fields then come back as "", because concatenating DBNull with "" yields "".
        rs = cm.ExecuteReader()
        If rs.Read Then
            maq.ID = Trim(rs.Item("Id") & "")
            maq.SN = Trim(rs.Item("SN") & "")
            maq.idArticulo = Trim(rs.Item("idArticulo") & "")
            maq.idGrupoEmpresario = Trim(rs.Item("idGrupoEmpresario") & "")
            maq.idEmpresa = Trim(rs.Item("idEmpresa") & "")
            maq.IP = Trim(rs.Item("IP") & "")
            maq.Mask = Trim(rs.Item("Mask") & "")
            maq.Gateway = Trim(rs.Item("Gateway") & "")
            maq.Marca = Trim(rs.Item("Marca") & "")
            maq.Model = Trim(rs.Item("Modelo") & "")
            ' Estado is True only when status is exactly 1.
            maq.Estado = (Trim(rs.Item("Estado") & "") = "1")
        End If

        rs.Close()

        cm.Dispose()
        cm = Nothing

        cn.Close()
        cn = Nothing

        GetDevice = maq

    End Function

    ''' <summary>
    ''' Devuelve una cadena de texto con encomillado simple, útil para la generación de mandatos SQL
    ''' </summary>
    ''' <param name="Texto">Texto a devolver</param>
    ''' <returns>El mismo texto, encomillado, o comillas vacías si es vacío</returns>
    ''' <remarks>Trima también el texto proporcionado. Si hay encomillado simple, lo duplica</remarks>
    Public Function SQLStr(ByVal Texto As String) As String

        ' Trims, doubles every single quote and wraps the result in quotes. Example: " it's "
        ' becomes 'it''s'. Nothing becomes '', since Trim(Nothing) returns "". Numeric arguments
        ' are turned into quoted text, which SQLite converts to numbers when compared with or
        ' stored in INTEGER columns.
        SQLStr = "'" & Replace(Trim(Texto) & "", "'", "''") & "'"

    End Function

    ''' <summary>
    ''' Devuelve uan cade de texto con valor '0' si la opción es False o '1' si la opción es True. Para salvar valores bool
    ''' </summary>
    ''' <param name="Opcion">Valor a evaluar</param>
    ''' <returns>'1' o '0'</returns>
    ''' <remarks>Devuelve '1' si el valor proporcionado es 'True', '0' si no</remarks>
    Public Function SQLBool(ByVal Opcion As Boolean) As String

        ' Returns an unquoted 1 or 0, the values the TINYINT duplex column in consultas holds.
        If Opcion Then ' True
            Return "1"
        Else         ' False
            Return "0"
        End If

    End Function

    ''' <summary>
    ''' Evalúa si un carácter proporcionado es ASCII o no
    ''' </summary>
    ''' <param name="C">Carácter a evaluar</param>
    ''' <returns>TRUE o FALSE</returns>
    ''' <remarks></remarks>
    Function EsASCII(ByVal C As String) As Boolean

        ' Only the first character is checked. 32 to 126 is printable ASCII, so a space counts
        ' while tab, DEL and accented letters do not. An empty string makes Substring raise.
        EsASCII = (Asc(C.Substring(0, 1)) >= 32 And Asc(C.Substring(0, 1)) <= 126)

    End Function

    ''' <summary>
    ''' Evalúa si un carácter proporcionado es alfanumérico o no
    ''' </summary>
    ''' <param name="C">Carácter a evaluar</param>
    ''' <returns>TRUE o FALSE</returns>
    ''' <remarks></remarks>
    Function EsAlfanumerico(ByVal C As String) As Boolean

        ' ASCII digits 48 to 57, capitals 65 to 90 and lower case 97 to 122. Accented letters and
        ' ñ fail.
        EsAlfanumerico = (Asc(C.Substring(0, 1)) >= 48 And Asc(C.Substring(0, 1)) <= 57) Or
            (Asc(C.Substring(0, 1)) >= 65 And Asc(C.Substring(0, 1)) <= 90) Or
            (Asc(C.Substring(0, 1)) >= 97 And Asc(C.Substring(0, 1)) <= 122)

    End Function

    ''' <summary>
    ''' Convierte una cadena que representa un valor hexadecimal en el valor original. 
    ''' Por ejemplo <code>StringToHexa("%4D") = "M"</code>
    ''' </summary>
    ''' <param name="Texto">Cadena de representación de valor hexa</param>
    ''' <returns>Cadena sin representación hexadecimal</returns>
    ''' <remarks></remarks>
    Function StringToHexa(ByVal Texto As String) As String

        Dim Cadena As String

        ' Text starting with "%" is read as "%XX" groups: the step of 3 lands on each "%", and Mid
        ' takes the two hex digits after it. Example: "%48%50" gives "HP". An empty Texto makes
        ' Substring raise.
        If Texto.Substring(0, 1) = "%" Then

            Cadena = ""

            ' The "%01%15" prefix is dropped only when more text follows it.
            If Len(Texto) > 6 AndAlso Texto.Substring(0, 6) = "%01%15" Then Texto = Mid(Texto, 7)

            ' A group whose two characters are not hex digits makes CInt raise.
            For I As Integer = 1 To Len(Texto) Step 3
                Cadena &= Chr(CInt("&h" & Mid(Texto, I + 1, 2)))
            Next I

        Else

            Cadena = Texto

        End If

        StringToHexa = Cadena

    End Function

    ''' <summary>
    ''' Retorna una cadena con solo caracteres alfanúmericos
    ''' </summary>
    ''' <param name="Texto">Texto a normalizar</param>
    ''' <returns>Cadena normalizada con _ en reemplazo de códigos especiales</returns>
    ''' <remarks></remarks>
    Public Function Normalize(ByVal Texto As String) As String

        Dim Inicio As Integer ' Posición del primer carácter válido
        Dim Fin As Integer ' Posición del último carácter válido
        Dim Cadena As String = Texto

        ' Inicio starts past the end and Fin at -1, so text with no printable character fails the
        ' Fin > Inicio test and returns "". The strict test also turns a single usable character
        ' into "".
        Normalize = ""
        Inicio = Cadena.Length
        Fin = -1

        ' Busca el primer carácter ASCII imprimible y el último que no sea un punto
        For I As Integer = 0 To Cadena.Length - 1
            If EsASCII(Cadena.Substring(I, 1)) Then
                If Inicio > I Then Inicio = I
                If Fin < I Then
                    If Not (InStr(".", Cadena.Substring(I, 1)) > 0) Then Fin = I
                End If
            End If
        Next I

        ' Example: "SN 12.." gives Inicio 0 and Fin 4, the last character that is not a dot. "SN
        ' 12" is decoded and ends as "SN_12".
        If Fin > Inicio Then

            Cadena = StringToHexa(Cadena.Substring(Inicio, Fin - Inicio + 1))
            ' The "-54-0" suffix is removed after decoding and before the trim to letters and
            ' digits.
            If Cadena.EndsWith("-54-0") Then Cadena = Cadena.Substring(0, Cadena.Length - 5)

            ' Busca el primer y el último carácter alfanumérico
            Inicio = Cadena.Length
            ' If non-empty decoded text holds no letter or digit, Inicio stays at the length and
            ' Fin at -1, and the result is "".
            Fin = -1
            For I As Integer = 0 To Cadena.Length - 1
                If EsAlfanumerico(Cadena.Substring(I, 1)) Then
                    If Inicio > I Then Inicio = I
                    If Fin < I Then Fin = I
                End If
            Next I

            ' Reemplaza por _ todo lo que no sea alfanumérico
            If Fin < Inicio Then Exit Function
            Cadena = Cadena.Substring(Inicio, Fin - Inicio + 1)
            For I As Integer = 0 To Cadena.Length - 1
                If EsAlfanumerico(Cadena.Substring(I, 1)) Then
                    Normalize &= Cadena.Substring(I, 1)
                Else
                    Normalize &= "_"
                End If
            Next I

        End If

    End Function

    ''' <summary>
    ''' Devuelve una cadena de conexión a partir de un nombre de base de datos
    ''' </summary>
    ''' <param name="dbName">Nombre de la base (System, Client o Insumos)</param>
    ''' <returns>Cadena de conexión</returns>
    ''' <remarks>Lo que hace es reemplazar [APP_PATH] por la ruta de la aplicación</remarks>
    Public Function GetConnectionString(ByVal dbName As String) As String

        Dim connectionString As String = ""

        ' Any other name leaves the connection string empty.
        Select Case dbName
            Case "System"
                connectionString = My.Settings.connStringSystem
            Case "Client"
                connectionString = My.Settings.connStringClient
            Case "Insumos"
                connectionString = My.Settings.connStringInsumos
        End Select

        ' [APP_PATH] becomes the entry assembly's folder plus a backslash, so a setting such as
        ' "[APP_PATH]name.db" needs no separator of its own.
        GetConnectionString = connectionString.Trim().Replace("[APP_PATH]", ApplicationPath() + "\")

    End Function

    Public Function GetIdGrupoEmpresario() As Long
        ' CLng raises on a non-numeric setting. Every counters and supplies query embeds this
        ' value, so each such write then fails into its Catch.
        GetIdGrupoEmpresario = CLng(My.Settings.idGrupoEmpresario)
    End Function

    Private Function ApplicationPath() As String
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location)
    End Function

    ''' <summary>
    ''' Retorna una cadena para el uso en la construcción de sentencias SQL
    ''' ATENCIÓN: Esta subrutina NO debe usarse en el caso de entrada de datos usando parámetros para evitar el riesgo de inyección SQL
    ''' </summary>
    ''' <param name="Texto">Texto a normalizar</param>
    ''' <returns>Cadena normalizada sin comillas simples ni acentos graves</returns>
    ''' <remarks></remarks>
    Public Function NormalizarSQL(ByVal Texto As String) As String

        Dim Inicio As Integer ' Posición del primer carácter válido
        Dim Fin As Integer ' Posición del último carácter válido
        Dim Cadena As String = Texto

        NormalizarSQL = ""
        Inicio = Cadena.Length
        Fin = -1

        ' Busca el primer carácter ASCII imprimible y el último que no sea un punto
        For I As Integer = 0 To Cadena.Length - 1
            If EsASCII(Cadena.Substring(I, 1)) Then
                If Inicio > I Then Inicio = I
                If Fin < I Then
                    If Not (InStr(".", Cadena.Substring(I, 1)) > 0) Then Fin = I
                End If
            End If
        Next I

        If Fin > Inicio Then

            Cadena = StringToHexa(Cadena.Substring(Inicio, Fin - Inicio + 1))
            ' Same suffix removal as in Normalize.
            If Cadena.EndsWith("-54-0") Then Cadena = Cadena.Substring(0, Cadena.Length - 5)

            ' Busca el primer y el último carácter alfanumérico
            Inicio = Cadena.Length
            Fin = -1
            For I As Integer = 0 To Cadena.Length - 1
                If EsAlfanumerico(Cadena.Substring(I, 1)) Then
                    If Inicio > I Then Inicio = I
                    If Fin < I Then Fin = I
                End If
            Next I

            ' Toma el contenido y le quita los símbolos de comentado
            Cadena = Cadena.Substring(Inicio, Fin - Inicio + 1)
            ' Unlike Normalize, inner spaces and punctuation are kept, and only characters 39 (')
            ' and 96 (`) are dropped. Example: "a'b c" gives "ab c".
            For I As Integer = 0 To Cadena.Length - 1
                If Asc(Cadena.Substring(I, 1)) = 39 Or
                    Asc(Cadena.Substring(I, 1)) = 96 Then
                    NormalizarSQL &= ""
                Else
                    NormalizarSQL &= Cadena.Substring(I, 1)
                End If
            Next I

        End If

    End Function

End Module
