' Wraps one of two person selection dialogs behind IPersonSelector and forwards every property and
' the ShowSelector call to it. A shared flag picks the implementation: FIPASelect when it is
' False, FPersauswahl when it is True. The shared constructor reads the flag once from the
' "RKVView.Core.UseNewPersonSelector" setting, which defaults to True. The shared TableName and
' TypTableName properties follow the same flag, so they reach the implementation that instances
' create.
Namespace Persons

Public Class PersonSelector
    Implements IPersonSelector

    ''' <summary>
    ''' The wrapped dialog, set by each constructor and used by every instance member.
    ''' </summary>
    Private m_PersonSelector As IPersonSelector

    Public Property Names As String Implements IPersonSelector.Names
        Get
            Return m_PersonSelector.Names
        End Get
        Set(value As String)
            m_PersonSelector.Names = value
        End Set
    End Property

    Public Property PNRs As String Implements IPersonSelector.PNRs
        Get
            Return m_PersonSelector.PNRs
        End Get
        Set(value As String)
            m_PersonSelector.PNRs = value
        End Set
    End Property

    Public Property ShowVirtuellePersonen As Boolean Implements IPersonSelector.ShowVirtuellePersonen
        Get
            Return m_PersonSelector.ShowVirtuellePersonen
        End Get
        Set(value As Boolean)
            m_PersonSelector.ShowVirtuellePersonen = value
        End Set
    End Property

    Private Shared m_UseNewPersonSelector As Boolean = True
    ''' <summary>
    ''' Runs once before the type is first used, so a later change to the setting does not switch
    ''' implementations in the running process.
    ''' </summary>
    Shared Sub New()
        m_UseNewPersonSelector = PropertyService.Get(Of Boolean)("RKVView.Core.UseNewPersonSelector", True)
    End Sub
    Public Sub New(PNRs As String, MaxNames As Integer, dataSource As TORTERIO.XMLStructure.TORTERIODataSource, Optional TableName As String = "T_FMS_PERSON")
        LoadConfig()
        If Not m_UseNewPersonSelector Then
            m_PersonSelector = New TORTERIO.BLL.Forms.FIPASelect(PNRs, MaxNames, dataSource)
        Else
            m_PersonSelector = New FPersauswahl(dataSource, PNRs, MaxNames, FPersauswahl.ExternalActions.Select)
        End If
    End Sub

    ''' <summary>
    ''' The enum arguments are converted into the chosen implementation's enums by their numeric
    ''' values, so members here must keep the same values as there. The new selector ignores
    ''' FormContent and InitialState, and it receives SecProvider only when one is passed.
    ''' </summary>
    Public Sub New(PNRs As String, MaxNames As Integer, datasource As TORTERIO.XMLStructure.TORTERIODataSource, FormContent As FormContent, InitialState As FormInitialState, ExternalActions As ExternalActions, Optional SecProvider As Secure.Interface.ISecurityProvider = Nothing)
        LoadConfig()
        If Not m_UseNewPersonSelector Then
            m_PersonSelector = New TORTERIO.BLL.Forms.FIPASelect(PNRs, MaxNames, datasource, CType(FormContent, TORTERIO.BLL.Forms.FIPASelect.FormContent), CType(InitialState, TORTERIO.BLL.Forms.FIPASelect.FormInitialState), CType(ExternalActions, TORTERIO.BLL.Forms.FIPASelect.ExternalActions))
        Else
            If SecProvider Is Nothing Then
                m_PersonSelector = New FPersauswahl(datasource, PNRs, MaxNames, CType(ExternalActions, FPersauswahl.ExternalActions))
            Else
                m_PersonSelector = New FPersauswahl(datasource, PNRs, MaxNames, CType(ExternalActions, FPersauswahl.ExternalActions), SecProvider)
            End If
        End If
    End Sub

    Private Sub LoadConfig()
    End Sub

    Public Function ShowSelector(Optional parent As System.Windows.Forms.IWin32Window = Nothing) As System.Windows.Forms.DialogResult Implements IPersonSelector.ShowSelector

        Return m_PersonSelector.ShowSelector(parent)

    End Function

    ''' <summary>
    ''' Values are distinct powers of two, so each occupies its own bit.
    ''' </summary>
    Public Enum FormContent
        IPA = 1
        IPA_External = 2
        External = 4
        ExternalTypeAdd = 8
    End Enum


    ''' <summary>
    ''' Implicit values 0, 1 and 2 are what CType carries into FIPASelect's FormInitialState.
    ''' </summary>
    Public Enum FormInitialState
        IPA 'Start With IPA
        External 'Start With External Table 
        ExternalAdd 'start With external / add only
    End Enum

    ''' <summary>
    ''' Implicit values 0, 1 and 2 are what CType carries into the wrapped selector's
    ''' ExternalActions.
    ''' </summary>
    Public Enum ExternalActions
        [Select]
        SelectAdd
        SelectAddRemove
    End Enum

    ''' <summary>
    ''' Reads and writes the shared person table name of whichever implementation the flag selects.
    ''' </summary>
    Public Shared Property TableName As String
        Get
            If Not m_UseNewPersonSelector Then
                Return TORTERIO.BLL.Forms.FIPASelect.TableName
            Else
                Return FPersauswahl.TableNamePers
            End If
        End Get
        Set(value As String)
            If Not m_UseNewPersonSelector Then
                TORTERIO.BLL.Forms.FIPASelect.TableName = value
            Else
                FPersauswahl.TableNamePers = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes the shared type table name of whichever implementation the flag selects.
    ''' </summary>
    Public Shared Property TypTableName As String
        Get
            If Not m_UseNewPersonSelector Then
                Return TORTERIO.BLL.Forms.FIPASelect.TypTableName
            Else
                Return FPersauswahl.TableNameTyp
            End If
        End Get
        Set(value As String)
            If Not m_UseNewPersonSelector Then
                TORTERIO.BLL.Forms.FIPASelect.TypTableName = value
            Else
                FPersauswahl.TableNameTyp = value
            End If
        End Set
    End Property



End Class

End Namespace
