Option Strict On
Option Explicit On

Imports System

Namespace a
    '''<summary>
    '''  Une classe de ressources fortement typées destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Runtime.InteropServices.ComVisibleAttribute(true),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public NotInheritable Class Resources
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Retourne l'instance ResourceManager mise en cache utilisée par cette classe.
        '''</summary>
        Public Shared Function GetResourceManager() As Global.System.Resources.ResourceManager
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim manager As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(cn.brk(188851884), GetType(Resources).Assembly)
                resourceMan = manager
            End If
            Return resourceMan
        End Function
        
        '''<summary>
        '''  Retourne la culture utilisée pour toutes les recherches de ressources à l'aide de cette classe.
        '''</summary>
        Public Shared Function GetCulture() As Global.System.Globalization.CultureInfo
            Return resourceCulture
        End Function
        
        '''<summary>
        '''  Remplace la propriété CurrentUICulture du thread actuel pour toutes
        '''  les recherches de ressources à l'aide de cette classe de ressources fortement typées.
        '''</summary>
        Public Shared Sub SetCulture(ByVal value As Global.System.Globalization.CultureInfo)
            resourceCulture = value
        End Sub
        
        Public Shared Function ElementNotFoundInArea() As String
            Return GetResourceManager().GetString(cn.brk(188851879), resourceCulture)
        End Function
        
        Public Shared ReadOnly Property PremiumNoSupport() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188851802), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrorOccurred() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188851808), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Wait() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188851831), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ServerAddress() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188851736), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CodeNotValidated() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188851750), resourceCulture)
            End Get
        End Property
        
        Public Shared Function SelectPendingTask() As String
            Return GetResourceManager().GetString(cn.brk(188850651), resourceCulture)
        End Function
        
        Public Shared ReadOnly Property SlowConnection() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850672), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BadCode() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850563), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SupportEnded() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850605), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BackToZero() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850623), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Pause() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850527), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UpdateSlotsOtherCopy() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850529), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UsedSlot() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850441), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LicenceSelected() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850451), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UsedSlots() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850481), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Slots() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850375), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property GoToSupport() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850403), resourceCulture)
            End Get
        End Property
        
        Public Shared Function SourceNotFound() As String
            Return GetResourceManager().GetString(cn.brk(188850423), resourceCulture)
        End Function
        
        Public Shared ReadOnly Property LicenseRestricted() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850334), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ValidUntil() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850337), resourceCulture)
            End Get
        End Property
        
        Public Shared Function SourceAnalysisError() As String
            Return GetResourceManager().GetString(cn.brk(188850249), resourceCulture)
        End Function
        
        Public Shared Function ScanAborted() As String
            Return GetResourceManager().GetString(cn.brk(188850246), resourceCulture)
        End Function
        
        Public Shared Function PendingTasksSaved() As String
            Return GetResourceManager().GetString(cn.brk(188850272), resourceCulture)
        End Function
        
        Public Shared ReadOnly Property ProgramWillQuit() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850291), resourceCulture)
            End Get
        End Property
        
        Public Shared Function FreeVersionLimited() As String
            Return GetResourceManager().GetString(cn.brk(188850192), resourceCulture)
        End Function
        
        Public Shared Function RemovableMediaNotRecommended() As String
            Return GetResourceManager().GetString(cn.brk(188850229), resourceCulture)
        End Function
        
        Public Shared ReadOnly Property NotifyNews() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188851156), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RestartRequired() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188851198), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FolderFilterAlreadyOpen() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188851074), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ReadOnlyDirectory() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188851117), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PendingTasksUnusable() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188851122), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EnterActivationCode() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188851032), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WantToContinue() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188851053), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FilterHidesFiles() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188851058), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoPendingTask() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850972), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FeatureNotPurchased() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850989), resourceCulture)
            End Get
        End Property
        
        Public Shared Function FolderMissing() As String
            Return GetResourceManager().GetString(cn.brk(188850994), resourceCulture)
        End Function
        
        Public Shared ReadOnly Property PreparingFilesForMac() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850904), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CryptoRefund() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850920), resourceCulture)
            End Get
        End Property
        
        Public Shared Function DownloadFile() As String
            Return GetResourceManager().GetString(cn.brk(188850933), resourceCulture)
        End Function
        
        Public Shared ReadOnly Property KeyRequired() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850823), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PaymentOptions() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850858), resourceCulture)
            End Get
        End Property
        
        Public Shared Function RecoveryOver() As String
            Return GetResourceManager().GetString(cn.brk(188850871), resourceCulture)
        End Function
        
        Public Shared ReadOnly Property ContinueRefund() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850779), resourceCulture)
            End Get
        End Property
        
        Public Shared Function AvailableAfterExport() As String
            Return GetResourceManager().GetString(cn.brk(188850796), resourceCulture)
        End Function
        
        Public Shared ReadOnly Property YourSelection() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188850814), resourceCulture)
            End Get
        End Property
        
        Public Shared Function Welcome() As String
            Return GetResourceManager().GetString(cn.brk(188850701), resourceCulture)
        End Function
        
        Public Shared Function PurchaseReceipt() As String
            Return GetResourceManager().GetString(cn.brk(188850725), resourceCulture)
        End Function
        
        Public Shared ReadOnly Property RawDiskRecognized() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188853700), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SystemNotPowerful() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188853743), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LowMemoryUsage() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188853748), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ScanRequired() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188853659), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RawDiskActivation() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188853669), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BigFileSystem32Bit() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188853581), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SystemChecks() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188853610), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RawBlackListing() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188853630), resourceCulture)
            End Get
        End Property
        
        Public Shared Function FolderNotAnalysed() As String
            Return GetResourceManager().GetString(cn.brk(188853533), resourceCulture)
        End Function
        
        Public Shared ReadOnly Property UpdateRequired() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188853561), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TooFewMemory() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188853441), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EscalationError() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188853463), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Updater() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188853503), resourceCulture)
            End Get
        End Property
        
        Public Shared Function SupportMessageTemplate() As String
            Return GetResourceManager().GetString(cn.brk(188853391), resourceCulture)
        End Function
        
        Public Shared ReadOnly Property AutomatedMessage() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188853423), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SystemMessage() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188853424), resourceCulture)
            End Get
        End Property
        
        Public Shared Function SupportMessageTemplateAlt() As String
            Return GetResourceManager().GetString(cn.brk(188853314), resourceCulture)
        End Function
        
        Public Shared ReadOnly Property DisconnectOtherCopies() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188853347), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Saving() As String
            Get
                Return GetResourceManager().GetString(cn.brk(188853257), resourceCulture)
            End Get
        End Property
        
        Public Shared Function CannotConnectToServer() As String
            Return GetResourceManager().GetString(cn.brk(188853274), resourceCulture)
        End Function
    End Class
End Namespace
