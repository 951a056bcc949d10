Imports DorleTra
Imports PelneVex.MFTEnums

''' <summary>
''' The connection configuration of a client program: the service configs of the computers it
''' talks to, each with its connections, kept in an XML file (DBAgentConfig, no schema in the
''' file). Changes stay pending until WriteXMLDatabase or DiscardChanges.
''' </summary>
Public Class MELRADEXComConfig
    ''' <summary>
    ''' Prefixed to each routine name passed to MELRADEX_RoutinePush.
    ''' </summary>
    Private Const ModuleName As String = "MELRADEXComConfig"
    Private ReadOnly m_Common As MELRADEXCommon
    Private ReadOnly m_FileName As String
    ''' <summary>
    ''' The methods that change, save, reject or copy the dataset lock on it; ServiceConfigList and
    ''' DBHasChanges read it without a lock.
    ''' </summary>
    Private ReadOnly m_DB As New DBAgentConfig

    ''' <summary>Reads FileName when it exists; otherwise starts empty and writes it on save.</summary>
    Public Sub New(Common As MELRADEXCommon, FileName As String)
        Dim RoutineLevel As Int32
        m_Common = Common
        m_FileName = FileName
        Try
            ' The level returned here goes to MELRADEX_RoutinePop in Finally, so the routine is
            ' popped even when the exception is rethrown.
            RoutineLevel = m_Common.MELRADEX_RoutinePush(Me.ModuleName & ".New", -2)
            If IO.File.Exists(FileName) Then
                m_DB.ReadXml(FileName)
                ' ReadXml loads rows as Added; accepting them makes DBHasChanges False after
                ' loading, and lets a later RejectChanges return to the loaded rows instead of
                ' removing them.
                m_DB.AcceptChanges()
            End If
        Catch ex As Exception
            ' The error is attached for the trace and then rethrown, so the caller still receives
            ' the original exception.
            m_Common.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        Finally
            m_Common.MELRADEX_RoutinePop(RoutineLevel)
        End Try
    End Sub

    Public ReadOnly Property ProductCategory As MELRADEXCommon.ProductCategories
        Get
            Return m_Common.ProductCategory
        End Get
    End Property

    Public ReadOnly Property DBHasChanges As Boolean
        Get
            ' True after any add, edit or delete since the last AcceptChanges, which runs after
            ' loading and after each save.
            Return m_DB.HasChanges()
        End Get
    End Property

    ''' <summary>
    ''' The config for this computer (name compared without case). Only when there is none is one
    ''' made, with one connection from the other arguments (AccessName empty: the computer name).
    ''' </summary>
    Public Function FindOrCreateServiceConfig(ComputerName As String, Optional AccessName As String = "", Optional AgentFlags As AgentConfig_Flags = AgentConfig_Flags.Server,
                                              Optional BindingType As BindingTypes = BindingTypes.GUI_SERVICE, Optional EncryptionType As EncryptionTypes = EncryptionTypes.UseDefault,
                                              Optional Port As Integer = 0, Optional ServiceFlags As Server_ServiceConfigsFlags = Server_ServiceConfigsFlags.None) As ServiceConfig
        Dim RoutineLevel As Int32
        Try
            RoutineLevel = m_Common.MELRADEX_RoutinePush(Me.ModuleName & ".FindOrCreateServiceConfig", -2)
            SyncLock m_DB
                ' Only live configs are searched, so "pc1" finds a config named "PC1", but a
                ' config deleted and not yet saved is not found and a new one is made.
                Dim Config As ServiceConfig = ServiceConfigList().FirstOrDefault(Function(s) String.Equals(s.ComputerName, ComputerName, StringComparison.OrdinalIgnoreCase))
                If Config Is Nothing Then
                    Config = m_DB.ServiceConfigs.NewRow()
                    Config.ServiceConfigId = Guid.NewGuid
                    Config.ComputerName = ComputerName
                    Config.Flags = ServiceFlags
                    ' The row is added before AddConnection because the relation's constraint
                    ' rejects a connection whose ServiceConfigId has no parent row in the table.
                    m_DB.ServiceConfigs.Rows.Add(Config)
                    ' An empty AccessName makes AddConnection use ComputerName as the access name.
                    Config.AddConnection(AccessName, AgentFlags, BindingType, EncryptionType, Port)
                End If
                Return Config
            End SyncLock
        Catch ex As Exception
            m_Common.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        Finally
            m_Common.MELRADEX_RoutinePop(RoutineLevel)
        End Try
    End Function

    Public Function ServiceConfigList() As List(Of ServiceConfig)
        ' Each call builds a new list, but its items are the dataset's own rows, so edits made
        ' through them are pending changes.
        Return DBAgentConfig.Live(m_DB.ServiceConfigs).ToList()
    End Function

    ''' <summary>Deletes the config and its connections; written on the next save.</summary>
    Public Sub DeleteServiceConfig(ServiceConfigId As Guid)
        Dim RoutineLevel As Int32
        Try
            RoutineLevel = m_Common.MELRADEX_RoutinePush(Me.ModuleName & ".DeleteServiceConfig", -2)
            SyncLock m_DB
                ' Find returns Nothing for an unknown id, so that case does nothing; the
                ' relation's default cascade also deletes the config's connection rows.
                m_DB.ServiceConfigs.Rows.Find(ServiceConfigId)?.Delete()
            End SyncLock
        Catch ex As Exception
            m_Common.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        Finally
            m_Common.MELRADEX_RoutinePop(RoutineLevel)
        End Try
    End Sub

    Public Sub WriteXMLDatabase()
        Dim RoutineLevel As Int32
        Try
            RoutineLevel = m_Common.MELRADEX_RoutinePush(Me.ModuleName & ".WriteXMLDatabase", -2)
            SyncLock m_DB
                ' GetFullPath makes sure a bare file name still has a folder, because
                ' GetDirectoryName of a bare name is empty and CreateDirectory would throw.
                Dim Folder As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(m_FileName))
                IO.Directory.CreateDirectory(Folder)
                ' WriteXml writes no schema and leaves out deleted rows, so the file holds only
                ' the current configuration.
                m_DB.WriteXml(m_FileName)
                ' Changes are accepted only after the write succeeds, so a failed write leaves
                ' them pending.
                m_DB.AcceptChanges()
            End SyncLock
        Catch ex As Exception
            m_Common.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        Finally
            m_Common.MELRADEX_RoutinePop(RoutineLevel)
        End Try
    End Sub

    ''' <summary>Drops every change since the last save.</summary>
    Public Sub DiscardChanges()
        Dim RoutineLevel As Int32
        Try
            RoutineLevel = m_Common.MELRADEX_RoutinePush(Me.ModuleName & ".DiscardChanges", -2)
            SyncLock m_DB
                ' RejectChanges restores the rows but not each ServiceConfig's cached connection
                ' list, so every list is rebuilt from the restored child rows.
                m_DB.RejectChanges()
                For Each Config As ServiceConfig In m_DB.ServiceConfigs
                    Config.ReloadConnections()
                Next
            End SyncLock
        Catch ex As Exception
            m_Common.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        Finally
            m_Common.MELRADEX_RoutinePop(RoutineLevel)
        End Try
    End Sub

    ''' <summary>A copy of the saved and pending configuration, to look through.</summary>
    Public Function CloneConfigDataset() As DBAgentConfig
        Dim RoutineLevel As Int32
        Try
            RoutineLevel = m_Common.MELRADEX_RoutinePush(Me.ModuleName & ".CloneConfigDataset", -2)
            Dim Copy As New DBAgentConfig
            SyncLock m_DB
                ' Only the merge needs the lock; the copy belongs to this call alone.
                Copy.Merge(m_DB)
            End SyncLock
            ' Accepting on the copy removes rows merged as deleted and clears pending marks, so
            ' the copy shows the configuration as it would be saved.
            Copy.AcceptChanges()
            Return Copy
        Catch ex As Exception
            m_Common.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        Finally
            m_Common.MELRADEX_RoutinePop(RoutineLevel)
        End Try
    End Function
End Class
