Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("QualaRex.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property Current_Cert() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Current_Cert", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Debug_CertIsExpired() As String
            Get
                Return ResourceManager.GetString("Debug_CertIsExpired", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_CertIsNearExpiration() As String
            Get
                Return ResourceManager.GetString("Debug_CertIsNearExpiration", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_ExportCert() As String
            Get
                Return ResourceManager.GetString("Debug_ExportCert", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_ExtractCertSuccess() As String
            Get
                Return ResourceManager.GetString("Debug_ExtractCertSuccess", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_GetCertStatus() As String
            Get
                Return ResourceManager.GetString("Debug_GetCertStatus", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_ImportCert() As String
            Get
                Return ResourceManager.GetString("Debug_ImportCert", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_PrivateKeyCreated() As String
            Get
                Return ResourceManager.GetString("Debug_PrivateKeyCreated", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_CertVerificationFailed() As String
            Get
                Return ResourceManager.GetString("Err_CertVerificationFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ExtractCert() As String
            Get
                Return ResourceManager.GetString("Err_ExtractCert", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_GetCertStatus() As String
            Get
                Return ResourceManager.GetString("Err_GetCertStatus", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_IntallCert() As String
            Get
                Return ResourceManager.GetString("Err_IntallCert", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_IsSelfSigned() As String
            Get
                Return ResourceManager.GetString("Err_IsSelfSigned", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ValidateWsusCertServer() As String
            Get
                Return ResourceManager.GetString("Err_ValidateWsusCertServer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_AddCertIntoPublisherStore() As String
            Get
                Return ResourceManager.GetString("Info_AddCertIntoPublisherStore", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_AddCertIntoRootStore() As String
            Get
                Return ResourceManager.GetString("Info_AddCertIntoRootStore", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CertExpirationDate() As String
            Get
                Return ResourceManager.GetString("Info_CertExpirationDate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CertificateNoFound() As String
            Get
                Return ResourceManager.GetString("Info_CertificateNoFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CreatingSelfSignedCert() As String
            Get
                Return ResourceManager.GetString("Info_CreatingSelfSignedCert", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_ImportCertSuccess() As String
            Get
                Return ResourceManager.GetString("Info_ImportCertSuccess", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_ExtractCertFailed() As String
            Get
                Return ResourceManager.GetString("Warning_ExtractCertFailed", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
