Imports System.Xml
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports System.Runtime.Serialization.Json

Imports System.Linq
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics

Partial Public Class DirectoryDatabase
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' Raises PropertyChanged with whatever name the caller passes. Callers pass the name as a
	''' literal, so a misspelt name raises an event that no binding listens for.
	''' </summary>
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

#Region "Code Values"

	''' <summary>
	''' Set once per instance during field initialisation by hashing through DirectoryShared. The
	''' private PASSWORD_MD5_12345 property is the only way it is read.
	''' </summary>
	Private ReadOnly _PASSWORD_MD5_12345 As String = DirectoryShared.CreateMd5Hash("12345")

	Private Const ROOT_CATEGORY_DESC As String = "##!##CATROOT##!##"
	Private Const DIRECTORY_DB_VERSION As Single = 5.00005
	Friend Const GALDELIO_DIRECTORY_CONTACT_GUID As String = "E1CF67CF-D839-471A-A1BC-C864299D4B82"
	Private Const GALDELIO_GUEST_USERNAME As String = "Guest"
	Private Const GALDELIO_GUEST_CONTACTNAME As String = "Guest User"

	''' <summary>Settings are saved in an XML file.</summary>
	Private Const SETTINGS_FILENAME = "DirectorySettings.xml"

#End Region

#Region "Application Area"

	Public Const PSDIRECTORY_PROGRAM_ID As Integer = 201
	Public Const DIRECTORY_APPAREA_ID As Integer = 201
	Private Const DIRECTORY_APPAREA_VERSION As Single = 5.0005

	''' <summary>
	''' Vendor contact-card values are Friend constants, so they are visible only inside this
	''' assembly.
	''' </summary>
	Friend Const BR_CONTACT_NAME As String = "GaldeLio Ltd."

	Friend Const BR_CONTACT_JOB As String = "System Integrators and developers of playout, logging, scheduling and newsroom software."

	Friend Const BR_CONTACT_TEL1 As String = "(+44)(0)1632 960000"

	Friend Const BR_CONTACT_EMAIL1 As String = "hello@vendor.example"

	Friend Const BR_CONTACT_EMAIL2 As String = "support@vendor.example"

	Friend Const BR_CONTACT_EMAIL3 As String = "licenses@vendor.example"

	Friend Const BR_CONTACT_WEB1 As String = "http://www.vendor.example"
	Friend Const BR_CONTACT_WEB2 As String = "http://www.vendor.example/support"

	Friend Const BR_CONTACT_NOTES As String = "For information on upgrading your product or to request information about other products in the GaldeLio range, please contact the Sales Team."

	''' <summary>
	''' Each EVAL and NOPSQUID pair joins an identifier with its licence display name.
	''' </summary>
	Public Const EVAL_PSQUID As String = "EVAL"
	Public Const EVAL_LICENSENAME As String = "Evaluation"
	Friend Const EVAL_DAYCODE As String = "1234"

	Public Const NOPSQUID_PSQUID As String = "NOPSQUID"
	Public Const NOPSQUID_LICENSENAME As String = "NoLicense"

	''' <summary>
	''' The watcher is built with Me during field initialisation, before the constructor body
	''' validates its argument. LoadProfile reports "ProfileLoaded" through it.
	''' </summary>
	Private ReadOnly MetricsWatcher As New GaldeLio.Common5.Metrics.ObjectWatcher(Me)
#End Region

#Region "Events"

	Public Event DirectoryOpened As DirectoryOpenedEventHandler

	Public Event DirectoryClosed As DirectoryClosedEventHandler


#Region "User Access"

	Public Event ContactLogin As ContactLoginEventHandler

	Public Event ContactRequestLogin As ContactRequestLoginEventHandler

	Public Event ContactLogout As ContactLogoutEventHandler

	Public Event ContactRequestLogout As ContactRequestLogoutEventHandler

#End Region

#Region "Contact"

	Public Event ContactSaved As ContactSavedEventHandler

	Public Event ContactDeleted As ContactDeletedEventHandler

#End Region

#Region "Contact Categories"

	Public Event ContactCategoriesChanged As ContactCategoriesChangedEventHandler

#End Region

#Region "Security Groups"

	Public Event SecurityGroupsChanged As SecurityGroupsChangedEventHandler

#End Region

#End Region

	''' <summary>
	''' Default profile name, matching the fallback LoadProfile uses for a blank name. SaveProfile
	''' builds its folder from Me.ProfileName.
	''' </summary>
	Private _ProfileName As String = "Profile1"

#Region "Properties"
	Private _IsOpen As Boolean
	Private _ProductInfo As New ProductInfo()

	Private _DirectorySettings As New DirectorySettings()
	Public Property DirectorySettings As DirectorySettings
		Get
			Return _DirectorySettings
		End Get
		Set(value As DirectorySettings)
			' Assigning an object that Equals the current one raises no PropertyChanged. When the
			' backing field is Nothing, any assignment notifies, including assigning Nothing
			' again.
			If _DirectorySettings Is Nothing OrElse Not _DirectorySettings.Equals(value) Then
				_DirectorySettings = value
				NotifyPropertyChanged("DirectorySettings")
			End If
		End Set
	End Property

	Public ReadOnly Property IsLoggedIn As Boolean
		Get
			' Both conditions are needed: a directory that is not open reports False even when
			' _CurrentUser is still set.
			Return Me._IsOpen AndAlso _CurrentUser IsNot Nothing
		End Get
	End Property


	Public Const DEFAULT_DATABASE_NAME As String = "DirectorySql"
	Private _DatabaseName As String = DEFAULT_DATABASE_NAME
	Public Property DatabaseName As String
		Get
			Return _DatabaseName
		End Get
		Set(ByVal value As String)
			' Unlike DirectorySettings, this setter has no validation and raises no change
			' notification.
			_DatabaseName = value
		End Set
	End Property

	Public ReadOnly Property ComputerName As String
		Get
			Return Environment.MachineName
		End Get
	End Property

	Public ReadOnly Property WindowsUserFullName As String
		Get
			Dim displayName As String = Nothing
			' Any failure to read the current principal is swallowed, so the property never throws
			' from here.
			Try
				Dim up As System.DirectoryServices.AccountManagement.UserPrincipal = System.DirectoryServices.AccountManagement.UserPrincipal.Current
				displayName = up.DisplayName
			Catch ex As Exception

			End Try

			' A blank display name is handled the same as a failed lookup and falls back to the
			' plain Windows user name.
			If String.IsNullOrWhiteSpace(displayName) Then
				displayName = Environment.UserName
			End If

			Return displayName
		End Get
	End Property

	Private _CurrentUser As Contact

	Private _SqlConnectionSettings As New SqlConnectionSettings()


#End Region

	Private _EventItemsAddedCount As Integer = 0
	''' <summary>
	''' A concurrent dictionary lets counts per integer key be updated from several threads without
	''' an explicit lock.
	''' </summary>
	Private ReadOnly _EventItemsAddedByTypeCount As New ConcurrentDictionary(Of Integer, Integer)()


	''' <summary>
	''' The checks run in order and the first failure throws. For example, a valid name with
	''' ProductId 0 throws the "greater than zero" message. Field initialisers, including the
	''' default ProductInfo, have already run and are then replaced here.
	''' </summary>
	Public Sub New(productInformation As ProductInfo)
		If productInformation Is Nothing Then
			Throw New DirectoryException("Product Information cannot be null.")
		ElseIf String.IsNullOrWhiteSpace(productInformation.ProductName) Then
			Throw New DirectoryException("Product Information application name cannot be null.")
		ElseIf productInformation.ProductId <= 0 Then
			Throw New DirectoryException("Product Information Id must be greater than zero.")
		End If

		Me._ProductInfo = productInformation
	End Sub

#Region "Profile"

	''' <summary>
	''' Blank names become "Profile1". _ProfileName is set before anything can fail, so a failed
	''' load still leaves the instance on the new profile. A missing file, bad XML and missing
	''' elements all end as NoSettingsFound, which callers cannot tell apart. Only folder creation
	''' failure gives LocationError.
	''' </summary>
	Public Function LoadProfile(profileName As String, silentMode As Boolean) As LoadSettingsResultEnum
		If String.IsNullOrWhiteSpace(profileName) Then
			profileName = "Profile1"
		End If
		Dim beginMethodText As String = $"Profile: {profileName}"
		___BRDebug.EnterMethod(beginMethodText)
		Me._ProfileName = profileName
		Dim theFolder As String = DirectoryShared.GetProfileFolder(profileName)
		' This return comes before the Try block, so the Finally does not run and this branch
		' closes the debug scope itself.
		If Not SharedMethods.CreateDirectory(theFolder, silentMode) Then
			___BRDebug.ExitMethod()
			Return LoadSettingsResultEnum.LocationError
		End If
		Dim settingsFilename As String = System.IO.Path.Combine(theFolder, SETTINGS_FILENAME)

		Try
			' Open XDocument from filename:
			Dim xDoc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(settingsFilename)

			' The null-conditional chain yields Nothing when either the root "directorySettings"
			' or its "directoryLocation" child is missing.
			Dim xDirectorySettings As System.Xml.Linq.XElement = xDoc?.Element("directorySettings")?.Element("directoryLocation")
			If xDirectorySettings Is Nothing Then
				Return LoadSettingsResultEnum.NoSettingsFound
			End If

			Dim xSqlSettings As System.Xml.Linq.XElement = xDirectorySettings.Element("sqlConnectionSettings")
			If xSqlSettings Is Nothing Then
				Return LoadSettingsResultEnum.NoSettingsFound
			End If
			' Settings are parsed into a fresh object and assigned only after SetXml returns, so a
			' throw inside SetXml leaves the current connection settings untouched.
			Dim loadedSettings As New SqlConnectionSettings()
			loadedSettings.SetXml(xSqlSettings)
			Me.SqlConnectionSettings = loadedSettings
			MetricsWatcher.TrackEvent("ProfileLoaded", Nothing, Nothing)
			Return LoadSettingsResultEnum.Success

		Catch ex As Exception
			beginMethodText = $"Failed to load Profile {profileName} : {ex.Message}"
			___BRDebug.Append(beginMethodText, DebugMode.Normal, DebugIndent.None)
			Return LoadSettingsResultEnum.NoSettingsFound
		Finally
			___BRDebug.ExitMethod2(DebugMode.Normal)
		End Try

	End Function

	''' <summary>
	''' An existing settings file is read so that content outside directoryLocation survives. Only
	''' that element's contents are replaced.
	''' </summary>
	Public Function SaveProfile(silentMode As Boolean) As Boolean
		___BRDebug.EnterMethod2(DebugMode.Normal)
		Dim theFolder As String = DirectoryShared.GetProfileFolder(Me.ProfileName)
		If Not SharedMethods.CreateDirectory(theFolder, silentMode) Then
			___BRDebug.ExitMethod2(DebugMode.Normal)
			Return False
		End If
		Dim settingsFilename As String = System.IO.Path.Combine(theFolder, SETTINGS_FILENAME)
		' Read current settings into an XDocument - and overwrite the Directory part.
		Dim xDoc As System.Xml.Linq.XDocument = Nothing
		If IO.File.Exists(settingsFilename) Then
			Try
				' The file is opened read-only and shares write and delete with others, so a file
				' held open by another process can still be read.
				Using fs As System.IO.FileStream = System.IO.File.Open(
					settingsFilename,
					System.IO.FileMode.Open,
					System.IO.FileAccess.Read,
					System.IO.FileShare.Read Or System.IO.FileShare.Write Or System.IO.FileShare.Delete
				)
					xDoc = System.Xml.Linq.XDocument.Load(fs)
				End Using
			Catch ex As Exception
			End Try
		End If
		' Read or parse errors were swallowed above, so an unreadable file is replaced by a new
		' document holding only directoryLocation.
		If xDoc Is Nothing Then
			xDoc = New System.Xml.Linq.XDocument()
			xDoc.Add(<directorySettings></directorySettings>)
		End If

		' A loaded file's root is used whatever its element name, since it is not checked against
		' directorySettings.
		Dim xDirectorySettings As System.Xml.Linq.XElement = xDoc.Root


		Try
			Dim xDirectoryLocation As System.Xml.Linq.XElement = XmlFn.GetOrCreateElement(xDirectorySettings, "directoryLocation")
			' RemoveAll clears both attributes and child nodes, so after AddFirst the element
			' holds only the current SQL connection settings.
			xDirectoryLocation.RemoveAll()
			xDirectoryLocation.AddFirst(Me._SqlConnectionSettings.GetXml())

			xDirectorySettings.Save(settingsFilename)
			Return True
		Catch ex As Exception
			' Failures are reported according to silentMode, logged, and turned into a False
			' result rather than an exception.
			___BRDebug.ReportError($"saving the Directory settings to {settingsFilename}", ex, silentMode)
			___BRDebug.AppendException(___BRDebug.DebugMode, ex)
			Return False
		Finally
			___BRDebug.ExitMethod2(DebugMode.Normal)
		End Try

	End Function

#End Region ' Profile

#Region "Contact"

	''' <summary>
	''' Checks run in order and the first match decides. A system account returns before any other
	''' test, even if it is disabled or expired, and Exit Sub still runs the Finally. Passwords are
	''' not checked here.
	''' </summary>
	Public Sub CheckContactCanLogin(theContact As Contact, bypassSoftwareAccountCheck As Boolean)
		' Check access details - this does not check the password though which is done elsewhere.
		___BRDebug.EnterMethod2(DebugMode.Normal)
		Try
			If theContact Is Nothing Then
				Throw New DirectoryException("Contact cannot be null")
			End If
			With theContact
				If .IsSystemAccount Then
					' Always let the system account in.
					Exit Sub
				ElseIf String.IsNullOrWhiteSpace(.LoginName) Then
					' No LoginName means no access.
					Throw New DirectoryException("You cannot login because your System Administrator has not given you a User Name.")
				ElseIf .LoginDisabled Then
					' Account disabled - this is generally for a valid person who is not allowed access.
					Throw New DirectoryException("You cannot login because your account has been disabled.")
				ElseIf Not bypassSoftwareAccountCheck AndAlso .IsSoftwareAccount Then
					' Account is for a program.
					Throw New DirectoryException("This account cannot login because it can only be used by special GaldeLio Contacts and Users Directory applications.")
				' Expiry is reached only when no earlier branch matched. An end value of
				' DateTime.MinValue means no expiry. Only dates are compared, so an end at 23:00
				' UTC permits login for the rest of that UTC day and fails from the next day.
				ElseIf .AccessEndUtc.HasValue Then
					' Check expiry date.
					If .AccessEndUtc.Value > DateTime.MinValue Then
						' Get the non-time component of expiry date and UTC now.
						If DateTime.UtcNow.Date > .AccessEndUtc.Value.Date Then
							Throw New DirectoryException("You cannot login because your account has expired.")
						End If
					End If
				End If
			End With

		Catch ex As Exception
			' Every exception, including this method's own DirectoryExceptions, is logged and then
			' rethrown with its original stack.
			___BRDebug.AppendException(___BRDebug.DebugMode, ex)
			Throw

		Finally
			___BRDebug.ExitMethod2(DebugMode.Normal)
		End Try

	End Sub

	Private ReadOnly Property PASSWORD_MD5_12345 As String
		Get
			Return Me._PASSWORD_MD5_12345
		End Get
	End Property
	''' <summary>
	''' CheckContactCanLogin takes its bypass flag as a parameter rather than reading this property.
	''' </summary>
	Private Property BypassSoftwareAccountCheck As Boolean

#End Region ' Contact

End Class
