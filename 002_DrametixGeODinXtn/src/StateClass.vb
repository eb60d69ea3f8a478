''' <summary>
''' Tracks a set of active state IDs in one shared instance, returned by Istance and created when
''' the shared field initializes. Activate, Deactivate and Contains forward through delegate fields
''' set in the constructor to private own_ methods that work on a list of strings. Activate ignores
''' Nothing, empty and already present IDs, so the list holds no duplicates; Deactivate ignores
''' Nothing and empty IDs and removes the match. Any further construction, possible only from inside
''' the class, throws ApplicationException because the instance then already exists.
''' </summary>
Public Class StateClass

#Region "Instance"

  Private Sub New()
    If (TheInstance Is Nothing) Then
      m_Activate = AddressOf own_Activate
      m_Contains = AddressOf own_Contains
      m_Deactivate = AddressOf own_Deactivate
      own_StateList = New List(Of String)
    Else
      Throw New ApplicationException("Singleton objcet was alredy created")
    End If
  End Sub

  Public Shared Function Istance() As StateClass
    Return TheInstance
  End Function

#End Region

#Region "DELEGATES"
  Delegate Sub Delegate_Activate(ByVal StateID As String)
  Delegate Sub Delegate_Deactivate(ByVal StateID As String)
  Delegate Function Delegate_Contains(ByVal StateID As String) As Boolean

  Public Sub Activate(ByVal StateID As String)
    m_Activate.Invoke(StateID)
  End Sub

  Public Sub Deactivate(ByVal StateID As String)
    m_Deactivate.Invoke(StateID)
  End Sub

  Public Function Contains(ByVal StateID As String) As Boolean
    Return m_Contains.Invoke(StateID)
  End Function

#End Region

#Region "Own"
  Private Sub own_Activate(ByVal StateID As String)
    If Not String.IsNullOrEmpty(StateID) Then
      If Not own_StateList.Contains(StateID) Then
        own_StateList.Add(StateID)
      End If
    End If
  End Sub

  Private Sub own_Deactivate(ByVal StateID As String)
    If Not String.IsNullOrEmpty(StateID) Then
      own_StateList.Remove(StateID)
    End If
  End Sub

  Private Function own_Contains(ByVal StateID As String) As Boolean
    Return own_StateList.Contains(StateID)
  End Function
#End Region

#Region "Private "

  Private m_Activate As Delegate_Activate
  Private m_Deactivate As Delegate_Deactivate
  Private m_Contains As Delegate_Contains
  Private Shared TheInstance As StateClass = New StateClass

  Private own_StateList As List(Of String)

#End Region

End Class
