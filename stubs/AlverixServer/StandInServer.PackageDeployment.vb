' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Package deployment: policy assignments, reconciliation, installs and uninstalls on
' devices and groups, and failed package tasks.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Shared ReadOnly AssignmentIntents As String() = {"Install", "Uninstall", "Exclude", "NoOpinion"}

    Private Sub RegisterPackageDeploymentKinds()
        Register(Of PackageAssignmentListRequestDto)("Package.Assignment.List", AddressOf ListPackageAssignments, "package.policy.view", "package.policy.manage", "package.policy.check")
        Register(Of PackageAssignmentMutationRequestDto)("Package.Assignment.Create", Function(s, r) SavePackageAssignment(r, True), "package.policy.manage")
        Register(Of PackageAssignmentMutationRequestDto)("Package.Assignment.Update", Function(s, r) SavePackageAssignment(r, False), "package.policy.manage")
        Register(Of PackageAssignmentDeleteRequestDto)("Package.Assignment.Delete", AddressOf DeletePackageAssignment, "package.policy.manage")
        Register(Of PackageDesiredStateGetRequestDto)("Package.DesiredState.Get", AddressOf GetPackageDesiredState, "package.policy.view", "package.policy.check")
        Register(Of PackageReconciliationRequestDto)("Package.Reconciliation.Preview", Function(s, r) ReconcilePackages(r, False), "package.policy.check")
        Register(Of PackageReconciliationRequestDto)("Package.Reconciliation.Apply", Function(s, r) ReconcilePackages(r, True), "package.policy.enforce")
        Register(Of PackageFailureActionRequestDto)("Package.Failure.RetryNow", Function(s, r) ActOnPackageFailure(r, True), "package.retry")
        Register(Of PackageFailureActionRequestDto)("Package.Failure.Reset", Function(s, r) ActOnPackageFailure(r, False), "package.failure.reset")
        Register(Of DevicePackageListRequestDto)("Device.Package.List", AddressOf ListDevicePackages, ViewPackagePermissions)
        Register(Of DevicePackageActionRequestDto)("Device.Package.Install", Function(s, r) RunDevicePackageAction(r, "Install"), "package.device.install")
        Register(Of DevicePackageActionRequestDto)("Device.Package.Uninstall", Function(s, r) RunDevicePackageAction(r, "Uninstall"), "package.device.uninstall")
        Register(Of GroupPackageListRequestDto)("Group.Package.List", AddressOf ListGroupPackages, ViewPackagePermissions)
        Register(Of GroupPackageActionRequestDto)("Group.Package.Install", Function(s, r) RunGroupPackageAction(r, "Install"), "package.group.install")
        Register(Of GroupPackageActionRequestDto)("Group.Package.Uninstall", Function(s, r) RunGroupPackageAction(r, "Uninstall"), "package.group.uninstall")
    End Sub

#Region "Policy"

    Private Function ListPackageAssignments(session As AdminSession, request As PackageAssignmentListRequestDto) As AdminResponseEnvelope
        Return Ok(New PackageAssignmentListResponseDto With {
            .Assignments = State.PackageAssignments.Where(Function(a) (request.IncludeDisabled OrElse a.Enabled) AndAlso
                                                                     (String.IsNullOrWhiteSpace(request.TargetType) OrElse ServerState.SameText(a.TargetType, request.TargetType)) AndAlso
                                                                     (String.IsNullOrWhiteSpace(request.TargetId) OrElse ServerState.SameText(a.TargetId, request.TargetId))).ToList()
        })
    End Function

    ''' <summary>
    ''' One policy per target and product. The target, product, intent and version must exist,
    ''' and a blocked version can't be pinned.
    ''' </summary>
    Private Function SavePackageAssignment(request As PackageAssignmentMutationRequestDto, create As Boolean) As AdminResponseEnvelope
        Dim assignment = request?.Assignment
        If assignment Is Nothing Then Return Fail("InvalidAssignment", "The package policy is missing.")
        Dim existing = State.PackageAssignments.FirstOrDefault(Function(a) a.AssignmentId = assignment.AssignmentId)
        If Not create AndAlso existing Is Nothing Then Return Fail("AssignmentNotFound", "That package policy no longer exists.")

        Dim targetId As Guid
        Dim targetName As String = Nothing
        If Guid.TryParse(assignment.TargetId, targetId) Then
            If ServerState.SameText(assignment.TargetType, "Device") Then targetName = State.FindDevice(targetId)?.MachineName
            If ServerState.SameText(assignment.TargetType, "Group") Then targetName = State.FindGroup(targetId)?.Name
        End If
        Dim product = State.GetProducts().FirstOrDefault(Function(p) ServerState.SameText(p, assignment.PackageId))
        Dim fixedVersion = ServerState.SameText(assignment.VersionMode, "FixedVersion")
        Dim pinned = If(fixedVersion, State.FindPackage(product, assignment.PackageVersion), Nothing)
        Dim problem As String = Nothing
        If targetName Is Nothing Then
            problem = $"No {assignment.TargetType} with id {assignment.TargetId} exists."
        ElseIf product Is Nothing Then
            problem = $"The package {assignment.PackageId} is not in the library."
        ElseIf Not AssignmentIntents.Any(Function(i) ServerState.SameText(i, assignment.Intent)) Then
            problem = $"'{assignment.Intent}' is not Install, Uninstall, Exclude or NoOpinion."
        ElseIf Not fixedVersion AndAlso Not ServerState.SameText(assignment.VersionMode, "LatestApproved") Then
            problem = $"'{assignment.VersionMode}' is not LatestApproved or FixedVersion."
        ElseIf fixedVersion AndAlso (pinned Is Nothing OrElse ServerState.SameText(pinned.Metadata.ApprovalState, "Blocked")) Then
            problem = $"{product} {assignment.PackageVersion} is not a version that can be assigned."
        ElseIf State.PackageAssignments.Any(Function(a) a IsNot existing AndAlso ServerState.SameText(a.TargetType, assignment.TargetType) AndAlso
                                                        ServerState.SameText(a.TargetId, targetId.ToString()) AndAlso ServerState.SameText(a.PackageId, product)) Then
            problem = $"{targetName} already has a policy for {product}."
        End If
        If problem IsNot Nothing Then Return Fail("InvalidAssignment", problem)

        If create Then
            assignment.AssignmentId = Guid.NewGuid()
            State.PackageAssignments.Add(assignment)
        Else
            State.PackageAssignments(State.PackageAssignments.IndexOf(existing)) = assignment
        End If
        assignment.TargetType = If(ServerState.SameText(assignment.TargetType, "Device"), "Device", "Group")
        assignment.TargetId = targetId.ToString()
        assignment.TargetName = targetName
        assignment.PackageId = product
        assignment.AssignmentType = "Direct"
        assignment.PackageVersion = If(fixedVersion, pinned.Metadata.Version, String.Empty)
        assignment.Explanation = $"{assignment.Intent} {product} ({If(fixedVersion, assignment.PackageVersion, "latest approved version")}) on {assignment.TargetType.ToLowerInvariant()} {targetName}."
        Return Ok(New PackageAssignmentMutationResponseDto With {.Message = $"Package policy saved: {assignment.Explanation}"})
    End Function

    Private Function DeletePackageAssignment(session As AdminSession, request As PackageAssignmentDeleteRequestDto) As AdminResponseEnvelope
        If State.PackageAssignments.RemoveAll(Function(a) a.AssignmentId = request.AssignmentId) = 0 Then
            Return Fail("AssignmentNotFound", "That package policy no longer exists.")
        End If
        Return Ok(New PackageAssignmentDeleteResponseDto With {.Message = "Package policy deleted."})
    End Function

    Private Function GetPackageDesiredState(session As AdminSession, request As PackageDesiredStateGetRequestDto) As AdminResponseEnvelope
        If State.FindDevice(request.DeviceId) Is Nothing Then Return UnknownPackageDevice(request.DeviceId)
        Return Ok(New PackageDesiredStateGetResponseDto())
    End Function

    ''' <summary>
    ''' Compares policy with the device; Apply then creates a task for every planned row.
    ''' </summary>
    Private Function ReconcilePackages(request As PackageReconciliationRequestDto, apply As Boolean) As AdminResponseEnvelope
        Dim device = State.FindDevice(request.DeviceId)
        If device Is Nothing Then Return UnknownPackageDevice(request.DeviceId)
        Dim rows = State.BuildReconciliationRows(device)
        Dim response As New PackageReconciliationResponseDto With {
            .Success = True,
            .Rows = rows,
            .AlreadyCompliantCount = rows.Where(Function(r) r.Decision = "AlreadyCompliant").Count(),
            .DeferredCount = rows.Where(Function(r) r.Decision = "RetryDeferred").Count(),
            .FailedCount = rows.Where(Function(r) r.Decision = "FailedBlocked" OrElse r.Decision = "InvalidDesiredState").Count(),
            .NoActionCount = rows.Where(Function(r) r.Decision = "NoAction" OrElse r.Decision = "Excluded").Count()
        }
        Dim planned = rows.Where(Function(r) r.Decision.EndsWith("Planned", StringComparison.Ordinal)).ToList()
        If apply Then
            For Each row In planned
                Dim uninstall = row.Decision = "UninstallPlanned"
                State.RunPackageTask(device, row.Product, If(uninstall, row.ActualVersion, row.DesiredVersion), If(uninstall, "Uninstall", "Install"), "Policy")
            Next
            response.CreatedCount = planned.Count
            If planned.Count > 0 Then NotifyPackageTaskChanged(device.DeviceId)
        End If
        response.Message = If(apply, $"{planned.Count} package task(s) created for {device.MachineName}.", $"{planned.Count} package task(s) would be created for {device.MachineName}.")
        Return Ok(response)
    End Function

    ''' <summary>
    ''' Retry runs the failed action again at once; Reset forgets the failure and creates no task.
    ''' </summary>
    Private Function ActOnPackageFailure(request As PackageFailureActionRequestDto, retry As Boolean) As AdminResponseEnvelope
        Dim device = State.FindDevice(request.DeviceId)
        Dim devicePackage = State.FindDevicePackage(request.DeviceId, request.Product)
        Dim failure = devicePackage?.Failure
        If device Is Nothing OrElse failure Is Nothing OrElse
           (Not String.IsNullOrWhiteSpace(request.Action) AndAlso Not ServerState.SameText(failure.Action, request.Action)) Then
            Return Fail("FailureNotFound", $"No failed package action for {request.Product} is recorded on this device.")
        End If
        If Not retry Then
            devicePackage.Failure = Nothing
            Return Ok(New PackageFailureActionResponseDto With {.Message = $"Failure state of {request.Product} reset."})
        End If
        Dim task = State.RunPackageTask(device, devicePackage.Product, failure.Version, failure.Action, failure.Source)
        NotifyPackageTaskChanged(device.DeviceId)
        Return Ok(New PackageFailureActionResponseDto With {.Message = $"Retry task {task.TaskId} {task.Status.ToLowerInvariant()}: {task.ResultSummary}"})
    End Function

#End Region

#Region "Devices and groups"

    Private Function ListDevicePackages(session As AdminSession, request As DevicePackageListRequestDto) As AdminResponseEnvelope
        Dim device = State.FindDevice(request.DeviceId)
        If device Is Nothing Then Return UnknownPackageDevice(request.DeviceId)
        Dim desired = State.GetDesiredAssignments(device)
        Dim products = State.GetProducts().Union(State.DevicePackages.Where(Function(d) d.DeviceId = device.DeviceId).Select(Function(d) d.Product), StringComparer.OrdinalIgnoreCase)
        Dim rows = products.Select(Function(product)
                                       Dim devicePackage = State.FindDevicePackage(device.DeviceId, product)
                                       Dim assignment As PackageAssignmentDto = Nothing
                                       desired.TryGetValue(product, assignment)
                                       Dim installed = If(devicePackage?.InstalledVersion, String.Empty)
                                       Dim latest = State.GetLatestApprovedVersion(product)
                                       Return New DevicePackageRowDto With {
                                           .Product = product,
                                           .PackageType = If(State.GetProductVersions(product).FirstOrDefault()?.Metadata.PackageType, String.Empty),
                                           .Installed = installed.Length > 0,
                                           .InstalledVersion = installed,
                                           .LatestApprovedVersion = latest,
                                           .Status = DevicePackageStatus(devicePackage, assignment, latest),
                                           .DesiredIntent = If(assignment?.Intent, String.Empty),
                                           .DesiredSource = If(assignment?.TargetType, String.Empty),
                                           .DesiredSourceName = If(assignment?.TargetName, String.Empty),
                                           .RequiredByDesiredState = ServerState.SameText(assignment?.Intent, "Install"),
                                           .LastActionResult = If(devicePackage?.LastActionResult, String.Empty),
                                           .FailureRetry = ServerState.ToFailureSummary(product, devicePackage?.Failure)
                                       }
                                   End Function).ToList()
        Return Ok(New DevicePackageListResponseDto With {.Packages = rows})
    End Function

    ''' <summary>
    ''' The words the Deployments view reads: failed, retry blocked, excluded, update available,
    ''' required but missing, installed.
    ''' </summary>
    Private Shared Function DevicePackageStatus(devicePackage As DevicePackageState, assignment As PackageAssignmentDto, latest As String) As String
        Dim failure = devicePackage?.Failure
        If failure IsNot Nothing Then
            Return If(failure.AttemptCount >= ServerState.PackageMaxAttempts, "Retry blocked", $"{failure.Action} failed")
        End If
        If ServerState.SameText(assignment?.Intent, "Exclude") Then Return "Excluded"
        Dim installed = If(devicePackage?.InstalledVersion, String.Empty)
        Dim required = ServerState.SameText(assignment?.Intent, "Install")
        If installed.Length = 0 Then Return If(required, "Required but missing", "Not installed")
        If required AndAlso latest.Length > 0 AndAlso ServerState.VersionComparer.Compare(installed, latest) < 0 Then Return "Update available"
        Return "Installed"
    End Function

    Private Function ListGroupPackages(session As AdminSession, request As GroupPackageListRequestDto) As AdminResponseEnvelope
        Dim group = State.FindGroup(request.GroupId)
        If group Is Nothing Then Return Fail("GroupNotFound", "That group no longer exists.")
        Dim devices = State.GetGroupDevices(group.GroupId, True).Where(Function(d) d.IsApproved).ToList()
        Dim groupIds = State.GetGroupAncestry(group.GroupId).Select(Function(g) g.GroupId.ToString()).ToList()
        Dim rows = State.GetProducts().Select(Function(product)
                                                  Dim latest = State.GetLatestApprovedVersion(product)
                                                  Dim states = devices.Select(Function(d) State.FindDevicePackage(d.DeviceId, product)).ToList()
                                                  Dim installed = states.Where(Function(s) Not String.IsNullOrEmpty(s?.InstalledVersion)).ToList()
                                                  Dim failed = states.Where(Function(s) s?.Failure IsNot Nothing).ToList()
                                                  Dim required = State.PackageAssignments.Any(Function(a) a.Enabled AndAlso ServerState.SameText(a.TargetType, "Group") AndAlso
                                                                                                          groupIds.Contains(a.TargetId) AndAlso ServerState.SameText(a.PackageId, product) AndAlso
                                                                                                          ServerState.SameText(a.Intent, "Install"))
                                                  Return New GroupPackageRowDto With {
                                                      .Product = product,
                                                      .PackageType = If(State.GetProductVersions(product).FirstOrDefault()?.Metadata.PackageType, String.Empty),
                                                      .LatestApprovedVersion = latest,
                                                      .RequiredByPolicy = required,
                                                      .DeviceCount = devices.Count,
                                                      .InstalledCount = installed.Count,
                                                      .MissingCount = If(required, devices.Count - installed.Count, 0),
                                                      .UpdateAvailableCount = installed.Where(Function(s) latest.Length > 0 AndAlso ServerState.VersionComparer.Compare(s.InstalledVersion, latest) < 0).Count(),
                                                      .PendingCount = 0,
                                                      .FailedCount = failed.Count,
                                                      .Status = If(failed.Count > 0, "Failed on some devices", If(installed.Count = 0, "Not installed", If(installed.Count = devices.Count, "Installed", "Mixed"))),
                                                      .LastActionResult = If(failed.FirstOrDefault()?.LastActionResult, String.Empty)
                                                  }
                                              End Function).ToList()
        Return Ok(New GroupPackageListResponseDto With {.Packages = rows})
    End Function

    Private Function RunDevicePackageAction(request As DevicePackageActionRequestDto, action As String) As AdminResponseEnvelope
        Dim device = State.FindDevice(request.DeviceId)
        If device Is Nothing OrElse Not device.IsApproved Then Return UnknownPackageDevice(request.DeviceId)
        Dim version As String = Nothing
        Dim refusal = ResolvePackageActionVersion(request.Product, request.Version, action, device, version)
        If refusal IsNot Nothing Then Return refusal
        Dim task = State.RunPackageTask(device, request.Product.Trim(), version, action, "Manual")
        NotifyPackageTaskChanged(device.DeviceId)
        Return Ok(New DevicePackageActionResponseDto With {.Message = $"{action} task {task.TaskId} for {request.Product} {version} on {device.MachineName}: {task.ResultSummary}"})
    End Function

    ''' <summary>
    ''' One task per approved device of the group and its subgroups.
    ''' </summary>
    Private Function RunGroupPackageAction(request As GroupPackageActionRequestDto, action As String) As AdminResponseEnvelope
        Dim group = State.FindGroup(request.GroupId)
        If group Is Nothing Then Return Fail("GroupNotFound", "That group no longer exists.")
        Dim devices = State.GetGroupDevices(group.GroupId, True).Where(Function(d) d.IsApproved).ToList()
        Dim version As String = Nothing
        Dim refusal = ResolvePackageActionVersion(request.Product, request.Version, action, Nothing, version)
        If refusal IsNot Nothing Then Return refusal
        Dim tasks = devices.Select(Function(d) State.RunPackageTask(d, request.Product.Trim(), version, action, "Manual")).ToList()
        For Each device In devices
            NotifyPackageTaskChanged(device.DeviceId)
        Next
        Dim failed = tasks.Where(Function(t) t.IsFailed).Count()
        Return Ok(New GroupPackageActionResponseDto With {
            .Success = devices.Count > 0,
            .Message = If(devices.Count = 0, $"{group.Name} has no approved devices.", $"{action} task created for {request.Product} {version} on {devices.Count} device(s) of {group.Name}; {failed} failed.")
        })
    End Function

    ''' <summary>
    ''' An install needs an approved version, the latest when none is named; an uninstall takes
    ''' the version the device has.
    ''' </summary>
    Private Function ResolvePackageActionVersion(product As String, requested As String, action As String, device As DeviceRecord, ByRef version As String) As AdminResponseEnvelope
        If State.GetProductVersions(product).Count = 0 Then Return PackageNotFound(product, Nothing)
        If action = "Uninstall" Then
            version = If(String.IsNullOrWhiteSpace(requested), If(If(device Is Nothing, Nothing, State.FindDevicePackage(device.DeviceId, product)?.InstalledVersion), State.GetLatestApprovedVersion(product)), requested.Trim())
            Return Nothing
        End If
        version = If(String.IsNullOrWhiteSpace(requested), State.GetLatestApprovedVersion(product), requested.Trim())
        Dim record = State.FindPackage(product, version)
        If record Is Nothing OrElse Not ServerState.SameText(record.Metadata.ApprovalState, ServerState.PackageApproved) Then
            Return Fail("PackageNotDeployable", $"{product} has no approved version {version} to install.")
        End If
        Return Nothing
    End Function

    Private Sub NotifyPackageTaskChanged(deviceId As Guid)
        BroadcastEventAsync("PackageTaskChanged", New PackageTaskChangedAdminEventDto With {.DeviceId = deviceId})
    End Sub

    Private Shared Function UnknownPackageDevice(deviceId As Guid) As AdminResponseEnvelope
        Return Fail("DeviceNotFound", $"No approved device with id {deviceId} is known.")
    End Function

#End Region

End Class
