''' <summary>
''' Gives every derived class one shared StateClass instance obtained from StateClass.Istance.
''' </summary>
Public MustInherit Class XtnBase
	Public Shared ReadOnly State As StateClass = StateClass.Istance()
End Class
