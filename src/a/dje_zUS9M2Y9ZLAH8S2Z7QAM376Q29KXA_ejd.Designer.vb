Option Strict On
Option Explicit On

Imports System

Namespace a

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Runtime.InteropServices.ComVisibleAttribute(true),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public NotInheritable Class dje_zUS9M2Y9ZLAH8S2Z7QAM376Q29KXA_ejd

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        Public Shared Function hqv() As Global.System.Resources.ResourceManager
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(cr.bib(1909261904), GetType(dje_zUS9M2Y9ZLAH8S2Z7QAM376Q29KXA_ejd).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Function

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        Public Shared Function hqw() As Global.System.Globalization.CultureInfo
            Return resourceCulture
        End Function

        Public Shared Sub hqx(ByVal value As Global.System.Globalization.CultureInfo)
            resourceCulture = value
        End Sub

        Public Shared Function hqy() As String
            Return hqv().GetString(cr.bib(1909261925), resourceCulture)
        End Function

        Public Shared ReadOnly Property dje_z33CR5TYU8TXP7SBWT6DG2_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261826), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zKBKDCMCT535XJYZ_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261868), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zN4SPYXQG_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261877), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zR255DFJ4PCG9ZXQ_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262276), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zR5246PSCUSCQTLPRMLFV5_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262310), resourceCulture)
            End Get
        End Property

        Public Shared Function hre() As String
            Return hqv().GetString(cr.bib(1909262209), resourceCulture)
        End Function

        Public Shared ReadOnly Property dje_zPSRGRAE3_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262268), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zTFXUHML8ZFDZSR79BWYW4_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262153), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zS2DDNZW2_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262191), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zDBJLD3L53AW4U3UCGKZ7D_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262205), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_z2CAUUB8E_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262109), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_z4CB5MN33LBDQH4Q_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262123), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zWPJA5XM3ANLTUPZ_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262131), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zGFADCNAXZ8EGYPN7KYUZ3GZ8XC23VFX82X_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261529), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_z2PFWF6HSKUNDDVSFW3EX4_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261563), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_z6B93VK6LCJN78JZ_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261445), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zG43YTPDE_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261481), resourceCulture)
            End Get
        End Property

        Public Shared Function hrq() As String
            Return hqv().GetString(cr.bib(1909261493), resourceCulture)
        End Function

        Public Shared ReadOnly Property dje_zWZ6U2HEU_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261406), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zZLKK86JY_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261419), resourceCulture)
            End Get
        End Property

        Public Shared Function hrt() As String
            Return hqv().GetString(cr.bib(1909261427), resourceCulture)
        End Function

        Public Shared Function hru() As String
            Return hqv().GetString(cr.bib(1909261318), resourceCulture)
        End Function

        Public Shared Function hrv() As String
            Return hqv().GetString(cr.bib(1909261356), resourceCulture)
        End Function

        Public Shared ReadOnly Property dje_zTTZRMMSSY54ZH6X9GLPEC_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261369), resourceCulture)
            End Get
        End Property

        Public Shared Function hrx() As String
            Return hqv().GetString(cr.bib(1909261788), resourceCulture)
        End Function

        Public Shared Function hry() As String
            Return hqv().GetString(cr.bib(1909261815), resourceCulture)
        End Function

        Public Shared ReadOnly Property dje_zT4BBJ8RLMV6DZVA_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261720), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zNSAQQ276BRAXFFQ_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261758), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_z7WBD25B5QRY6S5Q_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261642), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zD2VWFMPJRC76YYQ_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261679), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zTMJ3E4FVL2UYMJZ_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261690), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zSHAWF7NFML78KBZ_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261572), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zLDTTV4HJP6ZX3XQ_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261615), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_z6LH8ZGS5G3JWKEA_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909261626), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zTL5X76HS_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909263040), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zGSE9M9XRYJLWU9Z_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909263087), resourceCulture)
            End Get
        End Property

        Public Shared Function hsj() As String
            Return hqv().GetString(cr.bib(1909263098), resourceCulture)
        End Function

        Public Shared ReadOnly Property dje_zEJ39363N_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262980), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zSE9DTSPKRB26JG2_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262996), resourceCulture)
            End Get
        End Property

        Public Shared Function hsm() As String
            Return hqv().GetString(cr.bib(1909263031), resourceCulture)
        End Function

        Public Shared ReadOnly Property dje_zBBQMSL3X_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262917), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zRHQNZRSH46YP2SQ_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262930), resourceCulture)
            End Get
        End Property

        Public Shared Function hsp() As String
            Return hqv().GetString(cr.bib(1909262965), resourceCulture)
        End Function

        Public Shared ReadOnly Property dje_z6JFW72UB_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262849), resourceCulture)
            End Get
        End Property

        Public Shared Function hsr() As String
            Return hqv().GetString(cr.bib(1909262864), resourceCulture)
        End Function

        Public Shared ReadOnly Property dje_zJCHY7BTY_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262910), resourceCulture)
            End Get
        End Property

        Public Shared Function hst() As String
            Return hqv().GetString(cr.bib(1909263311), resourceCulture)
        End Function

        Public Shared Function hsu() As String
            Return hqv().GetString(cr.bib(1909263335), resourceCulture)
        End Function

        Public Shared ReadOnly Property dje_zR6K9QER3WX2A6SQ_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909263240), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zUN7HG9XQ_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909263277), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zZ6LW58QCJE6GV92_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909263288), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_z9G6WTGPZZSFKQ5Q_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909263169), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zS9NKFSAD2NUFM3Q_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909263207), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_z44EUU4WSNZG5KA2_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909263119), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zWZ4TPSNR_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909263122), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zXA6H2SVQARQDSJ2_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909263166), resourceCulture)
            End Get
        End Property

        Public Shared Function htd() As String
            Return hqv().GetString(cr.bib(1909262559), resourceCulture)
        End Function

        Public Shared ReadOnly Property dje_zC2HCUKV9FKVHGLA_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262563), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zRWJTHD6DYGPNZ5A_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262475), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zYWZHNMNQ4VU8PJYKKTZ83_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262485), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zU4QD7FXD9TQ4YJA_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262525), resourceCulture)
            End Get
        End Property

        Public Shared Function hti() As String
            Return hqv().GetString(cr.bib(1909262413), resourceCulture)
        End Function

        Public Shared ReadOnly Property dje_zHRQBC9TY_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262445), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zXYF3GQWZ_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262460), resourceCulture)
            End Get
        End Property

        Public Shared Function htl() As String
            Return hqv().GetString(cr.bib(1909262346), resourceCulture)
        End Function

        Public Shared ReadOnly Property dje_zHEJ86JNMEDBPQSQ_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262377), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dje_zCA3WL9EJ_ejd() As String
            Get
                Return hqv().GetString(cr.bib(1909262387), resourceCulture)
            End Get
        End Property

        Public Shared Function hto() As String
            Return hqv().GetString(cr.bib(1909262786), resourceCulture)
        End Function
    End Class
End Namespace
