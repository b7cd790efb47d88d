' A base class for value converters that need the project data source. It resolves the source
' lazily and keeps a shared list of converters whose caches can be invalidated in one call.
' Disposing a converter removes it from that list.
Imports TORTERIO.XMLStructure

Public Class DataConverterBase
    Implements IDisposable

    Protected m_ds As TORTERIODataSource

    Public Property Ds As TORTERIODataSource
        Get
            ' When no project is active, the null-conditional yields Nothing and the lookup is
            ' retried on the next read.
            If m_ds Is Nothing Then m_ds = XMLProject.ActiveProject?.GetDataSource(My.Settings.DataSource)
            Return m_ds
        End Get
        Set
            m_ds = Value
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ds As TORTERIODataSource)
        Me.New
        m_ds = ds
    End Sub

    ''' <summary>
    ''' Shared across all converter instances. Both invalidation methods walk this list, and Dispose
    ''' removes entries from it.
    ''' </summary>
    Private Shared m_Converter As List(Of DataConverterBase) = New List(Of DataConverterBase)

    Public Shared Sub InvalidateAllCache()
        For Each dc In m_Converter
            dc.InvalidateCache()
        Next
    End Sub

    Public Shared Sub InvalidateAllAtvCache()
        ' The cost-sum cache is cleared unconditionally. After that, only converters implementing
        ' IATVConverter are invalidated.
        AuftragKostensummeConverter.ClearCache()
        For Each dc In m_Converter
            If TypeOf dc Is IATVConverter Then
                dc.InvalidateCache()
            End If
        Next
    End Sub

    ''' <summary>
    ''' No-op by default; subclasses that cache data override this method to clear it.
    ''' </summary>
    Public Overridable Sub InvalidateCache()
    End Sub

    Private disposedValue As Boolean       ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The converter is removed from the shared list only on an explicit Dispose call. A
        ' repeated call does nothing because disposedValue is already set.
        If Not Me.disposedValue Then
            If (disposing) Then
                m_Converter.Remove(Me)
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
