' Models a named work item with three Boolean flags, a source kind and a client-groups string,
' plus a typed list that stores these items in insertion order.
Imports System
Imports System.Collections

Public Class WorkObject

#Region " Class Members "
	Private m_strName As String
	''' <summary>
	''' All three flags start False, so a new item has none of them set until a caller changes them.
	''' </summary>
	Private m_booLocked As Boolean = False
	Private m_booUnassign As Boolean = False
	Private m_booInvalid As Boolean = False
	''' <summary>
	''' Left uninitialized, so it defaults to the enum's first member, XML.
	''' </summary>
	Private m_wosSource As woSource
	Private m_strClientGroups As String
#End Region

#Region " Properties "
	Enum woSource
		XML
		SWO
	End Enum

	Public Property Name() As String
		Get
			Return m_strName
		End Get
		Set(ByVal Value As String)
			m_strName = Value
		End Set
	End Property

	Public Property Locked() As Boolean
		Get
			Return m_booLocked
		End Get
		Set(ByVal Value As Boolean)
			m_booLocked = Value
		End Set
	End Property

	Public Property Unassign() As Boolean
		Get
			Return m_booUnassign
		End Get
		Set(ByVal Value As Boolean)
			m_booUnassign = Value
		End Set
	End Property

	Public Property Invalid() As Boolean
		Get
			Return m_booInvalid
		End Get
		Set(ByVal Value As Boolean)
			m_booInvalid = Value
		End Set
	End Property

	Public Property Source() As woSource
		Get
			Return m_wosSource
		End Get
		Set(ByVal Value As woSource)
			m_wosSource = Value
		End Set
	End Property

	Public Property ClientGroups() As String
		Get
			Return m_strClientGroups
		End Get
		Set(ByVal Value As String)
			m_strClientGroups = Value
		End Set
	End Property
#End Region

End Class


Public Class WorkObjectCollection
	Inherits CollectionBase

	Public Sub New()
		MyBase.New()
	End Sub

	Default Public ReadOnly Property Item(ByVal Index As Integer) As WorkObject
		Get
			' An index outside 0 to Count-1 throws ArgumentOutOfRangeException from the underlying
			' list.
			Return CType(List(Index), WorkObject)
		End Get
	End Property

	Public Sub Add(ByVal Item As WorkObject)
		List.Add(Item)
	End Sub

	Public Sub Remove(ByVal Item As WorkObject)
		' Matches by reference, since WorkObject does not override Equals, and removes the first
		' match only; an absent item makes CollectionBase throw ArgumentException.
		List.Remove(Item)
	End Sub
End Class
