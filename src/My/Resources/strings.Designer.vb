Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class strings
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("WellaTro.strings", GetType(strings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '<summary>
        '  Looks up a localized string similar to Creation of Database failed!.
        '</summary>
        Friend Shared ReadOnly Property error_create_database_failed() As String
            Get
                Return ResourceManager.GetString("error_create_database_failed", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string similar to Failed to find configuration file!.
        '</summary>
        Friend Shared ReadOnly Property error_find_config_file() As String
            Get
                Return ResourceManager.GetString("error_find_config_file", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string similar to Start SOLMEVIA then start Outlook.
        '</summary>
        Friend Shared ReadOnly Property error_start_solmevia_details() As String
            Get
                Return ResourceManager.GetString("error_start_solmevia_details", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string similar to (see below for more details).
        '</summary>
        Friend Shared ReadOnly Property error_unexpected_t() As String
            Get
                Return ResourceManager.GetString("error_unexpected_t", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string similar to Reason:.
        '</summary>
        Friend Shared ReadOnly Property error_failed_to_start() As String
            Get
                Return ResourceManager.GetString("error_failed_to_start", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string similar to Failed to find configuration file at.
        '</summary>
        Friend Shared ReadOnly Property error_missing_config() As String
            Get
                Return ResourceManager.GetString("error_missing_config", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string similar to Reason:.
        '</summary>
        Friend Shared ReadOnly Property error_reason() As String
            Get
                Return ResourceManager.GetString("error_reason", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string similar to Failed to save mail!.
        '</summary>
        Friend Shared ReadOnly Property error_save_failed() As String
            Get
                Return ResourceManager.GetString("error_save_failed", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string similar to SaveItem().
        '</summary>
        Friend Shared ReadOnly Property error_save_failed_function() As String
            Get
                Return ResourceManager.GetString("error_save_failed_function", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string.
        '</summary>
        Friend Shared ReadOnly Property please_contact() As String
            Get
                Return ResourceManager.GetString("please_contact", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string similar to cmdSave_Click().
        '</summary>
        Friend Shared ReadOnly Property error_cmd_save_click() As String
            Get
                Return ResourceManager.GetString("error_cmd_save_click", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string similar to Error.
        '</summary>
        Friend Shared ReadOnly Property error_title() As String
            Get
                Return ResourceManager.GetString("error_title", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string similar to Save path is not defined for button .
        '</summary>
        Friend Shared ReadOnly Property error_save_path_not_defined() As String
            Get
                Return ResourceManager.GetString("error_save_path_not_defined", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string similar to Failed to create the save directory for button .
        '</summary>
        Friend Shared ReadOnly Property error_failed_to_create_directory() As String
            Get
                Return ResourceManager.GetString("error_failed_to_create_directory", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string similar to Failed to save the mail to GALTAFEN!.
        '</summary>
        Friend Shared ReadOnly Property error_failed_to_save_galtafen() As String
            Get
                Return ResourceManager.GetString("error_failed_to_save_galtafen", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string similar to Reason: the button is missing from the configuration..
        '</summary>
        Friend Shared ReadOnly Property error_reason_missing_from_config() As String
            Get
                Return ResourceManager.GetString("error_reason_missing_from_config", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string similar to Failed to save the selected item!.
        '</summary>
        Friend Shared ReadOnly Property error_selected_item() As String
            Get
                Return ResourceManager.GetString("error_selected_item", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized string similar to Failed to save the mail to a file!.
        '</summary>
        Friend Shared ReadOnly Property error_save_email() As String
            Get
                Return ResourceManager.GetString("error_save_email", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
