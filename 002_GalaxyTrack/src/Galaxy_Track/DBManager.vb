Imports RenleTro.Logger
Imports RenleTro.Data
Imports System.Data.SqlServerCe
Imports System.IO
Imports Resources

Namespace Galaxy_Track
    ''' <summary>
    ''' Keeps one SQL Server Compact database file under the application's persistent data folder.
    ''' The constructor builds its path and connection string and creates the file when it is
    ''' missing. Each of the three write methods runs one statement and, when the affected-row count
    ''' differs from a stored expected count, runs a second statement with the same values.
    ''' </summary>
    Public Class DBManager
        Inherits SqlCeConnectionManager

#Region "Shared Variables"

        Private Const cDBFileName As String = "GalaxyTrackInventory.sdf"
        ''' <summary>
        ''' Set once by the shared constructor as a full path. Friend, so other types in the
        ''' assembly can read the same folder.
        ''' </summary>
        Friend Shared DataDirectory As String

        ''' <summary>
        ''' Per-instance file path and connection string, both set in the constructor; Open reuses
        ''' cConnStr for every later connection.
        ''' </summary>
        Private cDBFilePath As String
        Private cConnStr As String

#End Region


#Region "Ctors"
        ''' <summary>
        ''' Runs before the first instance is built, so the folder exists before any instance
        ''' combines a file name with it.
        ''' </summary>
        Shared Sub New()
            DataDirectory = Path.GetFullPath(My.Application.PersistentAppDataDirectory)
            If Not Directory.Exists(DataDirectory) Then
                Directory.CreateDirectory(DataDirectory)
            End If
        End Sub

        Public Sub New()
            cDBFilePath = Path.Combine(DataDirectory, StringResources.GetString(3764))
            ' The file path sits between two resource strings, and the same text serves both
            ' database creation and every later Open.
            cConnStr = StringResources.GetString(3813) & cDBFilePath & StringResources.GetString(3838)
            ' Only a missing file triggers creation; an existing file is used as it is, whatever
            ' its contents.
            If Not Exists(cDBFilePath) Then
                CreateDatabase(cDBFilePath, cConnStr)
            End If
        End Sub

#End Region

#Region "Connection"

        Public Sub Open()
            ' Passes the connection string built in the constructor to the base class.
            OpenDatabase(cConnStr)
        End Sub
        Public Sub Close()
            CloseDatabase()
        End Sub


#End Region

#Region "Inventory"
        ''' <summary>
        ''' Formats four TagLocation values into the first statement and runs it. If the count check
        ''' fails, it rebuilds the values and runs a second statement. Exceptions are logged and
        ''' swallowed, so callers only see the returned Boolean.
        ''' </summary>
        Public Function UpsertItem(ByVal TagLoc As TagLocation) As Boolean
            Dim RowsAffected As Boolean = ResourceBlobs.ReadInt32(192) <> 0

            Try
                Dim strSql As String = StringResources.GetString(1208)
                ' The array size and the slot for each value come from stored numbers, so these
                ' numbers decide which {n} placeholder each value fills.
                Dim pa(ResourceBlobs.ReadInt32(196) - 1) As Object

                pa(ResourceBlobs.ReadInt32(200)) = AsValueString(TagLoc.ContainerId, ResourceBlobs.ReadInt32(204), ResourceBlobs.ReadInt32(208) <> 0)
                pa(ResourceBlobs.ReadInt32(212)) = AsValueString(TagLoc.LocationLevel1, ResourceBlobs.ReadInt32(216), ResourceBlobs.ReadInt32(220) <> 0)
                pa(ResourceBlobs.ReadInt32(224)) = AsValueString(TagLoc.LocationLevel2, ResourceBlobs.ReadInt32(228), ResourceBlobs.ReadInt32(232) <> 0)
                ' TimeStamp uses the same resource format that InsertAssociation uses for Now, so
                ' both write time values the same way.
                pa(ResourceBlobs.ReadInt32(236)) = AsValueString(TagLoc.TimeStamp, StringResources.GetString(1428), ResourceBlobs.ReadInt32(240) <> 0)

                ' String.Format places the values into the statement text itself, so the SQL that
                ' runs is whatever text results.
                strSql = String.Format(strSql, pa)

                ' This is true only when the affected-row count equals the stored expected count.
                ' Any other count, including zero rows, leads to the second statement.
                RowsAffected = ExecuteNonQuery(strSql) = ResourceBlobs.ReadInt32(244)

                If Not RowsAffected Then
                    Dim strUpdSql As String = StringResources.GetString(1475)
                    ' ReDim without Preserve drops the first array, so every slot is filled again
                    ' below.
                    ReDim pa(ResourceBlobs.ReadInt32(248) - 1)

                    pa(ResourceBlobs.ReadInt32(252)) = AsValueString(TagLoc.ContainerId, ResourceBlobs.ReadInt32(256), ResourceBlobs.ReadInt32(260) <> 0)
                    pa(ResourceBlobs.ReadInt32(264)) = AsValueString(TagLoc.LocationLevel1, ResourceBlobs.ReadInt32(268), ResourceBlobs.ReadInt32(272) <> 0)
                    pa(ResourceBlobs.ReadInt32(276)) = AsValueString(TagLoc.LocationLevel2, ResourceBlobs.ReadInt32(280), ResourceBlobs.ReadInt32(284) <> 0)
                    pa(ResourceBlobs.ReadInt32(288)) = AsValueString(TagLoc.TimeStamp, StringResources.GetString(1428), ResourceBlobs.ReadInt32(292) <> 0)

                    strSql = String.Format(strUpdSql, pa)
                    RowsAffected = ExecuteNonQuery(strSql) = ResourceBlobs.ReadInt32(296)
                End If

                ' Returns the outcome of the last statement that ran: the first one if it matched,
                ' otherwise the second.
                Return RowsAffected

            Catch ex As Exception
                ' The exception message goes into an args array that the logger formats with a
                ' resource message at a stored log level.
                Dim args(ResourceBlobs.ReadInt32(304) - 1) As Object
                args(ResourceBlobs.ReadInt32(308)) = ex.Message
                AppLogger.LogMsg(CType(ResourceBlobs.ReadInt32(300), LogLevel), StringResources.GetString(1707), args)

            End Try
            ' Reached only after an exception, since both success paths return inside the Try.
            Return ResourceBlobs.ReadInt32(312) <> 0

        End Function
        ''' <summary>
        ''' Follows the same two-step pattern for a container ID paired with the current time. Here
        ''' the format arguments are passed directly rather than through an array.
        ''' </summary>
        Public Function InsertAssociation(ByVal ContainerId As String) As Boolean
            Dim StatusQry As Boolean = ResourceBlobs.ReadInt32(316) <> 0

            Try
                ' Now is read again when the second statement is built, so that statement can
                ' carry a slightly later time than the first.
                Dim strSql As String = String.Format(StringResources.GetString(1786), _
                                                     AsValueString(ContainerId, ResourceBlobs.ReadInt32(320), ResourceBlobs.ReadInt32(324) <> 0), _
                                                     AsValueString(Now, StringResources.GetString(1428), ResourceBlobs.ReadInt32(328) <> 0))

                StatusQry = ExecuteNonQuery(strSql) = ResourceBlobs.ReadInt32(332)

                If Not StatusQry Then
                    strSql = String.Format(StringResources.GetString(1913), _
                                           AsValueString(ContainerId, ResourceBlobs.ReadInt32(336), ResourceBlobs.ReadInt32(340) <> 0), _
                                           AsValueString(Now, StringResources.GetString(1428), ResourceBlobs.ReadInt32(344) <> 0))
                    StatusQry = ExecuteNonQuery(strSql) = ResourceBlobs.ReadInt32(348)
                End If

                Return StatusQry

            Catch ex As Exception
                Dim args(ResourceBlobs.ReadInt32(356) - 1) As Object
                args(ResourceBlobs.ReadInt32(360)) = ex.Message
                AppLogger.LogMsg(CType(ResourceBlobs.ReadInt32(352), LogLevel), StringResources.GetString(2057), args)

            End Try
            Return ResourceBlobs.ReadInt32(364) <> 0

        End Function

        ''' <summary>
        ''' Follows the same two-step pattern as UpsertItem for a TrailerInv record, with the same
        ''' swallow-and-log handling of exceptions.
        ''' </summary>
        Public Function SaveTrailerInventory(ByVal pTrlInv As TrailerInv) As Boolean
            Dim RetStatus As Boolean = ResourceBlobs.ReadInt32(368) <> 0

            Try
                Dim strSql As String = StringResources.GetString(2150)
                Dim pa(ResourceBlobs.ReadInt32(372) - 1) As Object

                pa(ResourceBlobs.ReadInt32(376)) = AsValueString(pTrlInv.ContainerID, ResourceBlobs.ReadInt32(380), ResourceBlobs.ReadInt32(384) <> 0)
                pa(ResourceBlobs.ReadInt32(388)) = AsValueString(pTrlInv.TrailerNbr, ResourceBlobs.ReadInt32(392), ResourceBlobs.ReadInt32(396) <> 0)
                pa(ResourceBlobs.ReadInt32(400)) = AsValueString(pTrlInv.ShipmentNbr, ResourceBlobs.ReadInt32(404), ResourceBlobs.ReadInt32(408) <> 0)
                ' ToShortDateString follows the current culture, unlike the TimeStamp values,
                ' which use a fixed resource format.
                pa(ResourceBlobs.ReadInt32(412)) = pTrlInv.InventoryDate.ToShortDateString()

                strSql = String.Format(strSql, pa)

                RetStatus = ExecuteNonQuery(strSql) = ResourceBlobs.ReadInt32(416)

                If Not RetStatus Then
                    Dim strUpdSql As String = StringResources.GetString(2370)
                    ReDim pa(ResourceBlobs.ReadInt32(420) - 1)

                    pa(ResourceBlobs.ReadInt32(424)) = AsValueString(pTrlInv.ContainerID, ResourceBlobs.ReadInt32(428), ResourceBlobs.ReadInt32(432) <> 0)
                    pa(ResourceBlobs.ReadInt32(436)) = AsValueString(pTrlInv.TrailerNbr, ResourceBlobs.ReadInt32(440), ResourceBlobs.ReadInt32(444) <> 0)
                    pa(ResourceBlobs.ReadInt32(448)) = AsValueString(pTrlInv.ShipmentNbr, ResourceBlobs.ReadInt32(452), ResourceBlobs.ReadInt32(456) <> 0)
                    pa(ResourceBlobs.ReadInt32(460)) = pTrlInv.InventoryDate.ToShortDateString()

                    strSql = String.Format(strUpdSql, pa)
                    RetStatus = ExecuteNonQuery(strSql) = ResourceBlobs.ReadInt32(464)
                End If

                Return RetStatus

            Catch ex As Exception
                Dim args(ResourceBlobs.ReadInt32(472) - 1) As Object
                args(ResourceBlobs.ReadInt32(476)) = ex.Message
                AppLogger.LogMsg(CType(ResourceBlobs.ReadInt32(468), LogLevel), StringResources.GetString(2602), args)

            End Try
            Return ResourceBlobs.ReadInt32(480) <> 0

        End Function

#End Region

#Region "Static Functions"
        ''' <summary>
        ''' Checks only that the file is present, not that it holds a usable database.
        ''' </summary>
        Public Shared Function Exists(ByVal DataSource As String) As Boolean
            Return File.Exists(DataSource)
        End Function
        ''' <summary>
        ''' Makes sure the folder exists, creates an empty database file, then opens a connection
        ''' and runs three resource-held statements in order on one command.
        ''' </summary>
        Public Shared Function CreateDatabase(ByVal DataSource As String, _
                                ByVal ConnectionString As String) As Boolean

            Try
                Dim cn As SqlCeConnection
                Dim ce As SqlCeEngine

                ' DataSource need not lie under DataDirectory, so its own folder is checked here.
                Dim nFolder As String = Path.GetDirectoryName(DataSource)
                If Not Directory.Exists(nFolder) Then
                    Directory.CreateDirectory(nFolder)
                End If

                ce = New SqlCeEngine(ConnectionString)
                ' SqlCeEngine.CreateDatabase throws if the file already exists, which is why the
                ' constructor calls Exists first.
                ce.CreateDatabase()

                cn = New SqlCeConnection(ConnectionString)
                cn.Open()

                Dim cm As SqlCeCommand = cn.CreateCommand()
                ' A failure in any of these statements jumps to the catch block, skipping the
                ' remaining statements and the Close call.
                cm.CommandText = StringResources.GetString(2701)
                cm.ExecuteNonQuery()

                cm.CommandText = StringResources.GetString(3069)
                cm.ExecuteNonQuery()

                cm.CommandText = StringResources.GetString(3313)
                cm.ExecuteNonQuery()

                ' Closing here releases this connection before the instance opens its own through
                ' Open.
                cn.Close()

                Return ResourceBlobs.ReadInt32(484) <> 0

            Catch ex As Exception
                Dim args(ResourceBlobs.ReadInt32(492) - 1) As Object
                ' Unlike the write methods, which log only the message, this passes the whole
                ' exception object to the logger.
                args(ResourceBlobs.ReadInt32(496)) = ex
                AppLogger.LogMsg(CType(ResourceBlobs.ReadInt32(488), LogLevel), StringResources.GetString(3677), args)

            End Try
            Return ResourceBlobs.ReadInt32(500) <> 0

        End Function

#End Region


    End Class

End Namespace
