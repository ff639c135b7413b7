Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports SolnoFen.[Global]

Partial Friend NotInheritable Class MainForm
   Inherits System.Windows.Forms.Form

   Private _components As System.ComponentModel.IContainer = Nothing

   Friend WithEvents titleLabel As Label
   Friend WithEvents searchBox As TextBox
   Friend WithEvents searchButton As Button
   Friend WithEvents filterLabel As Label
   Friend WithEvents moduleFilter As ComboBox
   Friend WithEvents gridGroup As GroupBox
   Friend WithEvents moduleGrid As DataGridView
   Friend WithEvents detailsGroup As GroupBox
   Friend WithEvents detailsPathBox As TextBox
   Friend WithEvents browseButton As Button
   Friend WithEvents applyButton As Button
   Friend WithEvents autoStartCheck As CheckBox
   Friend WithEvents statusLabel As Label
   Friend WithEvents actionPanel As Panel
   Friend WithEvents profileNameBox As TextBox
   Friend WithEvents saveProfileButton As Button
   Friend WithEvents profileLabel As Label
   Friend WithEvents optionsGroup As GroupBox
   Friend WithEvents limitLabel As Label
   Friend WithEvents timeoutLabel As Label
   Friend WithEvents retryLabel As Label
   Friend WithEvents versionLabel As Label
   Friend WithEvents authorLabel As Label
   Friend WithEvents helpLink As LinkLabel
   Friend WithEvents sizeLabel As Label
   Friend WithEvents dateLabel As Label
   Friend WithEvents pathLabel As Label
   Friend WithEvents hashLabel As Label
   Friend WithEvents stateLabel As Label
   Friend WithEvents countLabel As Label
   Friend WithEvents ownerLabel As Label
   Friend WithEvents supportLink As LinkLabel
   Friend WithEvents moduleGroup As GroupBox
   Friend WithEvents moduleInfoLabel As Label
   Friend WithEvents importButton As Button
   Friend WithEvents exportButton As Button
   Friend WithEvents reloadButton As Button
   Friend WithEvents errorLabel As Label
   Friend WithEvents installButton As Button
   Friend WithEvents uninstallButton As Button
   Friend WithEvents enableButton As Button
   Friend WithEvents disableButton As Button
   Friend WithEvents updateButton As Button
   Friend WithEvents checkButton As Button
   Friend WithEvents repairButton As Button
   Friend WithEvents resetButton As Button
   Friend WithEvents scanButton As Button
   Friend WithEvents openFolderButton As Button
   Friend WithEvents closeButton As Button
   Friend WithEvents progressLabel As Label
   Friend WithEvents loadProgress As ProgressBar
   Friend WithEvents updateLink As LinkLabel

   Private Shared _instanceMutex As System.Threading.Mutex
   Private ReadOnly _broker As I_Broker
   Private _moduleRows As BindingList(Of ModuleRow)
   Private ReadOnly _toolTip As New ToolTip() With {.AutoPopDelay = 12000, .InitialDelay = 350, .ReshowDelay = 250, .ShowAlways = True}
   Private _isRefreshing As Boolean = False
   Private _refreshTimer As System.Windows.Forms.Timer
   Private _fallbackDescriptions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
   Private _moduleInfos As New Dictionary(Of String, C_ModuleInfo)(StringComparer.OrdinalIgnoreCase)
   Private _deviceId As String = String.Empty
   Private _isUpdating As Boolean
   Private _isInitialized As Boolean = False
   Private _allowAutoStart As Boolean = True

   Private Shared ReadOnly _pidFilePath As String = QuaneRia.oGF.f_Path_Combine(New String() {QuaneRia.oGF.f_Path_GetTempPath(), StringTable.GetString(1110149267)})
   Private Shared _lastOpenDirectory As String = String.Empty
   Private Shared ReadOnly _imageCache As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)
   Private Shared ReadOnly _imageCacheLock As New Object()
   Private Shared ReadOnly _stringCache As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
   Private Shared ReadOnly _resolvedVersionCache As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

   Friend Sub New(ByVal broker As I_Broker)
      _broker = broker
      InitializeComponent()
      ResetLayout()
      LoadWindowIcon()
      AppendVersionToTitle()
      ReservedHook()
      WireEvents()
      PlaceNearInventorView()
      ShowDeviceId()
      LoadModulesAsync()
      LoadCatalogAsync()
      LoadFilterText()
      PopulateCultures()
   End Sub

   'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
   Protected Overrides Sub Dispose(ByVal isDisposing As Boolean)
      Try
         If isDisposing AndAlso _components IsNot Nothing Then
            _components.Dispose()
         End If
      Finally
         MyBase.Dispose(isDisposing)
      End Try
   End Sub

End Class
