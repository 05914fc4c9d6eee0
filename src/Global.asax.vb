' Disables caching for page, handler, script, style, image and XML responses, refreshes
' application-wide settings and connections at the start of each page or handler request, and on
' master sync servers runs a repeating license sync. The sync is scheduled through a cache item
' whose expiry fires a removal callback. That callback runs the sync, optionally saves the results
' as XML, and schedules the next item, so the chain continues while config marks the sync as a
' background task. A page or handler request must arrive before the first item is scheduled.
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.Hosting
Imports System.Web.Caching
Imports System
Imports System.Collections.Generic
Imports System.IO

Imports AutoprovLibs
Imports AutoprovLibs.v2
Imports HelpersAutoprov.Enums
Imports ObnorelPublic

Public Class [Global]
	Inherits System.Web.HttpApplication

	''' <summary>
	''' Set by BeginRequest when the database can't be reached and never cleared here, so once set
	''' it stays for this pooled application instance.
	''' </summary>
	Dim pApplicationErrorString As String = ""

	Private Sub Global_PostRequestHandlerExecute(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PostRequestHandlerExecute
		Try
			' GetExtension keeps the dot and returns an empty string for extensionless paths such
			' as "/api/". Those paths match none of the tests, so their caching is left alone.
			Dim ext As String = Path.GetExtension(HttpContext.Current.Request.Path)
			If ext.EndsWith(".aspx", StringComparison.InvariantCultureIgnoreCase) Or ext.EndsWith(".ashx", StringComparison.InvariantCultureIgnoreCase) Or ext.EndsWith(".xml", StringComparison.InvariantCultureIgnoreCase) _
			Or ext.EndsWith(".js", StringComparison.InvariantCultureIgnoreCase) Or ext.EndsWith(".css", StringComparison.InvariantCultureIgnoreCase) _
			Or ext.EndsWith(".jpg", StringComparison.InvariantCultureIgnoreCase) Or ext.EndsWith(".png", StringComparison.InvariantCultureIgnoreCase) Then
				' Together these mark the response as already expired and not to be stored or kept
				' in history, and every cache must revalidate it, so each visit refetches it.
				Response.Cache.SetCacheability(HttpCacheability.NoCache)
				Response.Cache.SetExpires(Now.AddMinutes(-1))
				Response.Cache.SetNoStore()
				Response.Cache.SetNoServerCaching()
				Response.Cache.SetAllowResponseInBrowserHistory(False)
				Response.Cache.SetValidUntilExpires(False)
				Response.Cache.SetRevalidation(HttpCacheRevalidation.AllCaches)
			End If
		Catch
		End Try
	End Sub

	Private Sub Global_BeginRequest(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.BeginRequest
		Dim req As HttpRequest = HttpContext.Current.Request

		Dim relativePath As String = req.Path
		Dim relativePathAndQuery As String = relativePath & HelpersObnorelPublic.HTTP.RemoveQueryParam(req.Url.Query, "sessionid")
		Dim absolutePath As String = req.Url.GetLeftPart(UriPartial.Path)

		Dim ext As String = Path.GetExtension(relativePath)
		' Static files stop here, so the refresh below runs once per page or handler request only.
		If ext.EndsWith(".aspx", StringComparison.InvariantCultureIgnoreCase) = False And ext.EndsWith(".ashx", StringComparison.InvariantCultureIgnoreCase) = False Then Exit Sub

		HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_NinjaToolsHelper", False)
		HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_License", False)
		HelpersAutoprov.Application.SetApplicationGlobalVariable("AppAllowCloseDbConnection", False)
		HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_AutoBackup", False)
		HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_AutoBackupTimer", False)
		HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_PollCounterTimer", False)



		' CacheItemRemoved_MasterSyncLicenses later reads this entry as an HttpContext, so it must
		' be filled before any background task fires.
		HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_Context", False)

		HelpersAutoprov.Application.SetDbConnectionsII(False)

		' The same config object feeds the four interaction refreshes and the sync lookup below.
		Dim c As Structures.Config = Config.GetConfig(False, 0)
		HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(c, Structures.Config.Enums.InteractionType.ProvisioningEvents, False)
		HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(c, Structures.Config.Enums.InteractionType.Notifications, False)
		HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(c, Structures.Config.Enums.InteractionType.ServerCmds, False)
		HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(c, Structures.Config.Enums.InteractionType.ExtInventory, False)

		' Only the message is recorded; the request carries on.
		If HelpersObnorelPublic.SQL2.DbIsAccessible = False Then
			pApplicationErrorString = "Data base is not accessible!<br>Please start the autoprovisioning editor to difine database connection or chech the config.ini file!"
		End If


		'Start backgrund tasks. (Only for master sync servers !!!)
		Dim lic As ServerLicense.Lic = CType(Application("AppVarName_License"), ServerLicense.Lic)
		If lic.MasterSync IsNot Nothing And c.ServerSyncs IsNot Nothing Then
			If lic.MasterSync.Enabled Then
				If lic.MasterSync.IsMasterSyncServer Then
					' Find returns the first entry of that type, or Nothing if none exists.
					Dim sync As Structures.Config.ServerSync = c.ServerSyncs.Find(Function(x) x.Type = Enums.Sync.ServerSyncTypes.BG_AUTOPROV_MS_SYNC)
					If sync IsNot Nothing Then
						If sync.IsBgTask Then
							' Minutes become seconds, e.g. 5 gives 300. DoBgTask returns early
							' while the item is still cached, so later requests don't stack
							' schedules.
							DoBgTask(BgTasks.MasterSync_Licenses, sync.BgTaskTimerInMinutes * 60, "")
						End If
					End If
				End If
			End If
		End If

	End Sub

	Private Sub Global_AcquireRequestState(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.AcquireRequestState
		Try
			' Reading Session throws when the handler has no session state; the catch lets such
			' requests pass.
			Session.Item("SessDbConnectionIndex") = 0

		Catch ex As Exception

		End Try
	End Sub

	Private Sub Global_EndRequest(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.EndRequest


	End Sub

	Private Sub Global_Error(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Error

	End Sub

	''' <summary>
	''' Bound by name rather than Handles. The lock keeps other requests from reading these entries
	''' mid-clear.
	''' </summary>
	Private Sub Application_End(ByVal sender As Object, ByVal e As System.EventArgs)

		Application.Lock()

		Application("Application_NinjaToolsHelper") = Nothing
		Application("AppVarName_License") = Nothing

		Application.UnLock()
	End Sub


	''' <summary>
	''' Shared and replaced on every DoBgTask call; holding the reference keeps the latest one-shot
	''' timer from being collected before it fires.
	''' </summary>
	Private Shared pBgTaskTimer As Threading.Timer

	Private Enum BgTasks
		MasterSync_Licenses
	End Enum

	Private Sub DoBgTask(ByVal bgTask As BgTasks, ByVal seconds As Integer, Optional ByVal bgTaskExtension As String = "")
		Dim cacheItemName As String = "BG_TASK_"
		' The key comes from the enum name, e.g. "BG_TASK_MasterSync_Licenses", and becomes
		' "BG_TASK_MasterSync_Licenses&x" with extension "x".
		cacheItemName = cacheItemName & System.Enum.GetName(GetType(BgTasks), bgTask)

		If bgTaskExtension > "" Then cacheItemName = cacheItemName & "&" & bgTaskExtension

		' An existing item means a run is already pending for this key.
		If Not System.Web.HttpRuntime.Cache(cacheItemName) Is Nothing Then Exit Sub

		Dim callback As CacheItemRemovedCallback = Nothing
		Select Case bgTask
			Case BgTasks.MasterSync_Licenses
				' Mono runs removal callbacks inside the cache's lock, where the cache can't be
				' used, so the job runs on a pool thread.
				callback = Sub(k, v, r) Threading.ThreadPool.QueueUserWorkItem(Sub(state) CacheItemRemoved_MasterSyncLicenses(k, v, r))
		End Select

		' The stored value is the interval itself. Expiry is absolute at now plus seconds, and
		' NotRemovable keeps memory pressure from firing the callback early.
		System.Web.HttpRuntime.Cache.Add(cacheItemName, seconds, Nothing, _
																			System.DateTime.Now.AddSeconds(seconds), _
																			System.Web.Caching.Cache.NoSlidingExpiration, _
																			System.Web.Caching.CacheItemPriority.NotRemovable, _
																			callback)
		' Mono's cache timer stops for good once no timed item is left, so this timer reads the
		' item when it has expired, and the read removes it and runs the callback.
		pBgTaskTimer = New Threading.Timer(Sub(state) System.Web.HttpRuntime.Cache.Get(cacheItemName), Nothing, (seconds + 1) * 1000, Threading.Timeout.Infinite)
	End Sub

	''' <summary>
	''' The removal reason is ignored, so any removal of the item continues the chain.
	''' </summary>
	Private Sub CacheItemRemoved_MasterSyncLicenses(ByVal key As String, ByVal value As Object, ByVal reason As CacheItemRemovedReason)
		' Pool threads have no request context, so the one saved by BeginRequest is installed for
		' the helpers called below.
		HttpContext.Current = CType(Application("Application_Context"), HttpContext)
		' Config is read again here, so config changes take effect from the next cycle.
		Dim _conf As Structures.Config = Config.GetConfig(True, 0)
		If _conf IsNot Nothing Then
			If _conf.ServerSyncs IsNot Nothing Then
				Dim sync As Structures.Config.ServerSync = _conf.ServerSyncs.Find(Function(x) x.Type = Enums.Sync.ServerSyncTypes.BG_AUTOPROV_MS_SYNC)
				If sync IsNot Nothing Then
					If sync.IsBgTask Then
						MasterSync_Licenses(_conf)
						' Rescheduling happens after the sync returns, so the interval counts from
						' the end of one run to the start of the next.
						DoBgTask(BgTasks.MasterSync_Licenses, sync.BgTaskTimerInMinutes * 60, "")
					End If
				End If
			End If
		End If
	End Sub

	Private Sub MasterSync_Licenses(ByVal config As Structures.Config)
		Try
			Dim lic As ServerLicense.Lic = CType(Application("AppVarName_License"), ServerLicense.Lic)
			Dim sync_results As List(Of Structures.Sync.SyncResult) = MasterSync.SyncLicenses(lic, config, 0, Enums.Sync.RequestType.TriggerByBgTask, "")

			Dim sync As Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x) x.Type = Enums.Sync.ServerSyncTypes.BG_AUTOPROV_MS_SYNC)
			If sync.SaveXmlResults Then
				Try
					Dim xml As String = HelpersObnorelPublic.XML.Converts.IndentXML(HelpersObnorelPublic.Data.GenericToXML(Of List(Of Structures.Sync.SyncResult))(sync_results, "SyncResults"))
					' The file name carries local time to the second, so each run writes a
					' separate file unless two runs finish within the same second.
					Dim filePath As String = Path.Combine(sync.XmlResultsFolder, String.Format("sync_result_{0:yyyyMMdd_HHmmss}.xml", Now))
					Dim di As New DirectoryInfo(sync.XmlResultsFolder)
					' The folder is created on the first save if it is missing.
					If di.Exists = False Then di.Create()
					HelpersObnorelPublic.InOut.WriteTextData(filePath, xml, Nothing)
				Catch ex As Exception

				End Try
			End If

		Catch ex As Exception

		End Try

	End Sub
End Class
