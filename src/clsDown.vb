''' <summary>
''' Holds the two lists for the updater: program updates and paid updates. Both start empty and are
''' only Nothing if a caller assigns Nothing.
''' </summary>
Public Class clsDown
    ''' <summary> Aggiornamenti (programmi) </summary>
    Private _Update As New List(Of clsUpdate)
    ''' <summary> Aggiornamenti (programmi) </summary>
    Public Property Update() As List(Of clsUpdate)
        Get
            Return _Update
        End Get
        Set(ByVal value As List(Of clsUpdate))
            ' Stores the caller's list reference, so later changes to that list show up here.
            _Update = value
        End Set
    End Property
    ''' <summary> Aggiornamenti (pagamento) </summary>
    Private _Pay As New List(Of clsPay)
    ''' <summary> Aggiornamenti (pagamento) </summary>
    Public Property Pay() As List(Of clsPay)
        Get
            Return _Pay
        End Get
        Set(ByVal value As List(Of clsPay))
            _Pay = value
        End Set
    End Property

    ''' <summary>
    ''' Versions, date and size are kept as text, so any comparison or arithmetic has to parse them
    ''' first.
    ''' </summary>
    Public Class clsUpdate
        ''' <summary> Nome disciplina </summary>
        Property Name As String = ""
        ''' <summary> Versione installata corrente </summary>
        Property VerCurr As String = ""
        ''' <summary> Versione da scaricare </summary>
        Property VerDown As String = ""
        ''' <summary> Data di aggiornamento </summary>
        Property UpdDate As String = ""
        ''' <summary> Dimensione aggiornamento </summary>
        Property UpdDim As String = ""
        ''' <summary> Nome file da scaricare </summary>
        Property FileDown As String = ""
        ''' <summary> Nome file da mettere sul PC </summary>
        Property FileSave As String = ""

        Public Sub New(ByVal vstrName As String, ByVal vstrVerC As String, ByVal vstrVerD As String, ByVal vstrDate As String, ByVal vstrDim As String, _
                       ByVal vstrFileD As String, ByVal vstrFileS As String)
            Name = vstrName
            VerCurr = vstrVerC
            VerDown = vstrVerD
            UpdDate = vstrDate
            UpdDim = vstrDim
            FileDown = vstrFileD
            FileSave = vstrFileS
        End Sub
        ''' <summary>
        ''' Leaves every field as the empty string, never Nothing.
        ''' </summary>
        Public Sub New()
        End Sub
    End Class

    Public Class clsPay
        ''' <summary> Nome disciplina </summary>
        Property Name As String = ""
        ''' <summary> Versione da scaricare </summary>
        Property VerDown As String = ""

        Public Sub New(ByVal vstrName As String, ByVal vstrVer As String)
            Name = vstrName
            VerDown = vstrVer
        End Sub
        Public Sub New()
        End Sub
    End Class
End Class
