' Builds a read-only record from one comma-separated line. LoadFromLine splits the text, keeps
' field 1 as the name and puts the other nine fields into BoundedCounter fields, and the
' properties read those counters back. LoadFromLine must run before any property is read, because
' the counters are only created there.
Option Strict On
Option Explicit On

Public Class CharacterRecord


    Public Sub New()

    End Sub
    ''' <summary>
    ''' Needs at least ten fields, indexes 0 to 9. Each call creates fresh counters, so values from
    ''' an earlier line are replaced, not merged. Every field except index 1 goes through CInt, so a
    ''' non-numeric one makes the load fail.
    ''' </summary>
    Public Sub LoadFromLine(ByVal sro As String)

        Dim rsp() As String

        Dim sromoto As String

        ' The same fixed string is passed as the first argument of every counter this record
        ' creates.
        sromoto = "体験版　僕は王国行政官プラス"

        CreateCounters(sromoto)

        rsp = sro.Split(","c)

        ' Field order is 0 Id, 1 Name, 2 Health, 3 Attack, 4 Defense, 5 IsAlive, 6 Speed, 7 Range,
        ' 8 Cost, 9 Rarity, so the line "7,x,2,..." gives Id 7 and Health 2.
        mon_num_instance.SetValue(CInt(rsp(0)))
        mon_name_instance = CStr(rsp(1))
        mon_lvl_instance.SetValue(CInt(rsp(2)))
        mon_hp_instance.SetValue(CInt(rsp(3)))
        mon_mp_instance.SetValue(CInt(rsp(4)))
        mon_atk_instance.SetValue(CInt(rsp(5)))
        mon_matk_instance.SetValue(CInt(rsp(6)))
        mon_def_instance.SetValue(CInt(rsp(7)))
        mon_mdef_instance.SetValue(CInt(rsp(8)))
        mon_koutiku_instance.SetValue(CInt(rsp(9)))

    End Sub

#Region "トークン"
    Private mon_num_instance As BoundedCounter
    Private mon_name_instance As String
    Private mon_lvl_instance As BoundedCounter
    Private mon_hp_instance As BoundedCounter
    Private mon_mp_instance As BoundedCounter
    Private mon_atk_instance As BoundedCounter
    Private mon_matk_instance As BoundedCounter
    Private mon_def_instance As BoundedCounter
    Private mon_mdef_instance As BoundedCounter
    Private mon_koutiku_instance As BoundedCounter
#End Region
#Region "プロパティ"
    '各々のモンスター別IDを示す。
    Public ReadOnly Property Id() As Integer
        Get
            Return CInt(mon_num_instance.GetValue)
        End Get
    End Property
    '敵の名前
    Public ReadOnly Property Name() As String
        Get
            Return mon_name_instance
        End Get
    End Property
    Public ReadOnly Property Health() As Integer
        Get
            Return CInt(mon_lvl_instance.GetValue)
        End Get
    End Property
    Public ReadOnly Property Attack() As Integer
        Get
            Return CInt(mon_hp_instance.GetValue)
        End Get
    End Property
    Public ReadOnly Property Defense() As Integer
        Get
            Return CInt(mon_mp_instance.GetValue)
        End Get
    End Property
    Public ReadOnly Property IsAlive() As Boolean
        Get
            ' Only a stored value of exactly 1 reads as True; 0 and any other number read as
            ' False.
            If mon_atk_instance.GetValue = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property Speed() As Integer
        Get
            Return CInt(mon_matk_instance.GetValue)
        End Get
    End Property
    Public ReadOnly Property Range() As Integer
        Get
            Return CInt(mon_def_instance.GetValue)
        End Get
    End Property
    Public ReadOnly Property Cost() As Integer
        Get
            Return CInt(mon_mdef_instance.GetValue)
        End Get
    End Property
    Public ReadOnly Property Rarity() As Integer
        Get
            Return CInt(mon_koutiku_instance.GetValue)
        End Get
    End Property
#End Region

    Private Sub CreateCounters(ByRef sro As String)
        '生成
        mon_num_instance = New BoundedCounter(sro, 0, "")
        mon_lvl_instance = New BoundedCounter(sro, 0, "")
        mon_hp_instance = New BoundedCounter(sro, 0, "")
        mon_mp_instance = New BoundedCounter(sro, 0, "")
        mon_atk_instance = New BoundedCounter(sro, 0, "")
        mon_matk_instance = New BoundedCounter(sro, 0, "")
        mon_def_instance = New BoundedCounter(sro, 0, "")
        mon_mdef_instance = New BoundedCounter(sro, 0, "")
        mon_koutiku_instance = New BoundedCounter(sro, 0, "")
    End Sub
End Class
