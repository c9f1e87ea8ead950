' Holds two ana pages and a current pq item, and hands most of its work to aeb.ipt(). Each
' forwarding method packs its arguments into an object array under a fixed string key and passes
' that array with aeb.ipr(), calling baw when it needs a result and biq when it does not.
Namespace b
Partial Public NotInheritable Class dje_zS32VZDWR3A6B4GNQS38SC9SAYNRQ_ejd

    Friend lmz As dje_z45LJ4TT9ABM4QGDCWEEFMA85BZRXZM7C57343VYM_ejd

    Dim firstPage As ana
    Dim secondPage As ana
    ''' <summary>
    ''' Starts as Nothing, so no item is current until one is set.
    ''' </summary>
    Dim currentItem As pq = Nothing

    ''' <summary>
    ''' Thirteen strings, each built by rq.ftv from an integer; they are filled once and shared by
    ''' every instance.
    ''' </summary>
    Private Shared itemNames As String() = New String() {
        rq.ftv(-1312255196), rq.ftv(-1312255182), rq.ftv(-1312255172), rq.ftv(-1312255214), rq.ftv(-1312255201),
        rq.ftv(-1312255132), rq.ftv(-1312255115), rq.ftv(-1312255166), rq.ftv(-1312255160), rq.ftv(-1312255147),
        rq.ftv(-1312255069), rq.ftv(-1312255064), rq.ftv(-1312255051)}

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Shared Function lnk(ByVal a As String) As ana
        ' The Object that baw returns is cast with DirectCast, so a result of any other type
        ' throws InvalidCastException.
        Return DirectCast(aeb.ipt().baw(aeb.ipr(), "#?b57>[:Z6", New Object() {a}), ana)
    End Function

    Public Function lnl() As ana
        Return firstPage
    End Function

    Public Function lnm() As ana
        Return secondPage
    End Function

    Friend Sub lnn(a As dje_zGPF5GXLLNDXNG6LVFMXJV6MVYQGA_ejd, p As Integer)
        ' Me goes first in the array so the call acts on this instance, unlike the shared lnk.
        aeb.ipt().biq(aeb.ipr(), "1g+!d>[:YI", New Object() {Me, a, p})
    End Sub

    Private Function lno(c As ajo, t As dje_zGPF5GXLLNDXNG6LVFMXJV6MVYQGA_ejd, p As Integer) As Boolean
        Return DirectCast(aeb.ipt().baw(aeb.ipr(), "m9*Us>[:Y_", New Object() {Me, c, t, p}), Boolean)
    End Function

    Private Function lnp(c As ajo, t As dje_zGPF5GXLLNDXNG6LVFMXJV6MVYQGA_ejd, p As Integer) As Boolean
        Return DirectCast(aeb.ipt().baw(aeb.ipr(), "H<FEU>[:[T", New Object() {Me, c, t, p}), Boolean)
    End Function

    Public Sub lnq()
        aeb.ipt().biq(aeb.ipr(), "bZe7T>[:[\", New Object() {Me})
    End Sub

    Public Sub lnr(i As ana)
        aeb.ipt().biq(aeb.ipr(), "\63!>>[:Zr", New Object() {Me, i})
    End Sub

End Class
End Namespace
