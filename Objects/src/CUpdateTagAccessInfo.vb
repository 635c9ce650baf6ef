''' <summary>
''' Holds one tag's access update as a fixed record: the constructor stores the tag number, the
''' access type (Access or Offline), whether access is allowed and the head number, and read-only
''' properties return them unchanged. Being Serializable, each instance can be serialized along with
''' these four fields.
''' </summary>
<Serializable()> Public Class CUpdateTagAccessInfo
	Enum AccessTypeEnum
		Access
		Offline
	End Enum

	Private _TagNumber As Long
	Private _AccessType As AccessTypeEnum
	Private _AccessAllowed As Boolean
	Private _HeadNumber As Integer

	Sub New(ByVal TagNumber As Long, ByVal AccessType As AccessTypeEnum, ByVal AccessAllowed As Boolean, ByVal HeadNumber As Integer)
		_TagNumber = TagNumber
		_AccessType = AccessType
		_AccessAllowed = AccessAllowed
		_HeadNumber = HeadNumber
	End Sub

	ReadOnly Property TagNumber() As Long
		Get
			return _TagNumber
		End Get
	End Property
	ReadOnly Property AccessType() As AccessTypeEnum
		Get
			return _AccessType
		End Get
	End Property

	ReadOnly Property AccessAllowed() As Boolean
		Get
			Return _AccessAllowed
		End Get
	End Property


	ReadOnly Property HeadNumber() As Integer
		Get
			return _HeadNumber
		End Get
	End Property

End Class
