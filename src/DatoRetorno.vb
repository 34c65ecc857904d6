''' <summary>
''' Carries a call's outcome: a message, a result of any type in Dato, and an integer Autorizado.
''' The values can be set one by one after the empty constructor, or all at once through the
''' three-argument constructor.
''' </summary>
Public Class DatoRetorno

#Region "Variables"

    Private m_Msg As String
    ''' <summary>
    ''' Typed Object, so BL_Persona stores the DAL's insert result here and then tests it as a
    ''' Boolean.
    ''' </summary>
    Private m_Dato As Object
    Private m_Autorizado As Integer


#End Region

#Region "Propiedades"
    Public Property Msg() As String
        Get
            Return m_Msg
        End Get
        Set(ByVal Value As String)
            m_Msg = Value
        End Set
    End Property
    Public Property Dato() As Object
        Get
            Return m_Dato
        End Get
        Set(ByVal Value As Object)
            m_Dato = Value
        End Set
    End Property
    Public Property Autorizado() As Integer
        Get
            Return m_Autorizado
        End Get
        Set(ByVal Value As Integer)
            m_Autorizado = Value
        End Set
    End Property
#End Region

    Sub New()

    End Sub

    Public Sub New(ByVal xDatoRetorno As Object, ByVal xMensaje As String, ByVal xAutorizado As Integer)
        Msg = xMensaje
        Dato = xDatoRetorno
        Autorizado = xAutorizado
    End Sub
End Class
