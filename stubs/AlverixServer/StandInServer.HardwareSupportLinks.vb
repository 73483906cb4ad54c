' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Hardware support link rules: list, create, update, delete, preview, and resolving
' them for a device from its hardware inventory.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Const HardwareSupportLinksPermission As String = "Settings.HardwareSupportLinks.Edit"

    Private Sub RegisterHardwareSupportLinkKinds()
        Register(Of HardwareSupportLinkListRequestDto)("HardwareSupportLink.List", Function(s, r) Ok(New HardwareSupportLinkListResponseDto With {.Rules = State.HardwareSupportLinks.ToList()}), HardwareSupportLinksPermission)
        Register(Of HardwareSupportLinkMutationRequestDto)("HardwareSupportLink.Create", AddressOf CreateHardwareSupportLink, HardwareSupportLinksPermission)
        Register(Of HardwareSupportLinkMutationRequestDto)("HardwareSupportLink.Update", AddressOf UpdateHardwareSupportLink, HardwareSupportLinksPermission)
        Register(Of HardwareSupportLinkDeleteRequestDto)("HardwareSupportLink.Delete", AddressOf DeleteHardwareSupportLink, HardwareSupportLinksPermission)
        Register(Of HardwareSupportLinkPreviewRequestDto)("HardwareSupportLink.Preview",
                                                          Function(s, r) Ok(ServerState.FillHardwareSupportLinks(r?.Rule, r?.Manufacturer, r?.Model, r?.Serial)), HardwareSupportLinksPermission)
        Register(Of DeviceHardwareSupportLinksResolveRequestDto)("Device.HardwareSupportLinks.Resolve", AddressOf ResolveHardwareSupportLinks,
                                                                 "devices.view", "device.summary.view", "device.hardware_inventory.view")
    End Sub

    Private Function CreateHardwareSupportLink(session As AdminSession, request As HardwareSupportLinkMutationRequestDto) As AdminResponseEnvelope
        Dim refusal = RefuseHardwareSupportLink(request?.Rule)
        If refusal IsNot Nothing Then Return refusal
        Dim rule = request.Rule
        rule.Id = Guid.NewGuid()
        rule.CreatedUtc = DateTimeOffset.UtcNow
        rule.UpdatedUtc = rule.CreatedUtc
        State.HardwareSupportLinks.Add(rule)
        Return HardwareSupportLinkChanged(session, "hardwaresupportlink.create", rule, $"Created hardware support link {rule.Name}.")
    End Function

    Private Function UpdateHardwareSupportLink(session As AdminSession, request As HardwareSupportLinkMutationRequestDto) As AdminResponseEnvelope
        Dim index = State.HardwareSupportLinks.FindIndex(Function(r) r.Id = If(request?.Rule?.Id, Guid.Empty))
        If index < 0 Then Return Fail("NotFound", "No hardware support link has that id.")
        Dim refusal = RefuseHardwareSupportLink(request.Rule)
        If refusal IsNot Nothing Then Return refusal
        Dim rule = request.Rule
        rule.CreatedUtc = State.HardwareSupportLinks(index).CreatedUtc
        rule.UpdatedUtc = DateTimeOffset.UtcNow
        State.HardwareSupportLinks(index) = rule
        Return HardwareSupportLinkChanged(session, "hardwaresupportlink.update", rule, $"Updated hardware support link {rule.Name}.")
    End Function

    Private Function DeleteHardwareSupportLink(session As AdminSession, request As HardwareSupportLinkDeleteRequestDto) As AdminResponseEnvelope
        Dim rule = State.HardwareSupportLinks.FirstOrDefault(Function(r) r.Id = If(request?.RuleId, Guid.Empty))
        If rule Is Nothing Then Return Fail("NotFound", "No hardware support link has that id.")
        State.HardwareSupportLinks.Remove(rule)
        Return HardwareSupportLinkChanged(session, "hardwaresupportlink.delete", rule, $"Deleted hardware support link {rule.Name}.")
    End Function

    ''' <summary>
    ''' The values come from the device's hardware inventory, then its summary; the request's
    ''' values fill only what the server doesn't know.
    ''' </summary>
    Private Function ResolveHardwareSupportLinks(session As AdminSession, request As DeviceHardwareSupportLinksResolveRequestDto) As AdminResponseEnvelope
        Dim device = State.FindDevice(If(request?.DeviceId, Guid.Empty))
        If device Is Nothing Then Return Fail("NotFound", "No device has that id.")
        Dim summary = device.HardwareInventory?.Summary
        Dim pick = Function(values As String()) values.FirstOrDefault(Function(v) Not String.IsNullOrWhiteSpace(v))
        Return Ok(State.ResolveHardwareSupportLinks(pick({summary?.Manufacturer, device.Manufacturer, request.Manufacturer}),
                                                    pick({summary?.Model, device.Model, request.Model}),
                                                    pick({summary?.SerialNumber, device.SerialNumber, request.Serial})))
    End Function

    Private Shared Function RefuseHardwareSupportLink(rule As HardwareSupportLinkRuleDto) As AdminResponseEnvelope
        If rule Is Nothing OrElse String.IsNullOrWhiteSpace(rule.Name) Then Return Fail("InvalidRequest", "A hardware support link needs a name.")
        If String.IsNullOrWhiteSpace(rule.ManufacturerUrlTemplate) AndAlso String.IsNullOrWhiteSpace(rule.ModelUrlTemplate) AndAlso String.IsNullOrWhiteSpace(rule.SerialUrlTemplate) Then
            Return Fail("InvalidRequest", "A hardware support link needs at least one URL template.")
        End If
        Return Nothing
    End Function

    Private Function HardwareSupportLinkChanged(session As AdminSession, eventType As String, rule As HardwareSupportLinkRuleDto, message As String) As AdminResponseEnvelope
        State.RecordAudit(session, eventType, "HardwareSupportLinks", "HardwareSupportLink", rule.Id.ToString("D"), rule.Name, message)
        Return Ok(New HardwareSupportLinkMutationResponseDto With {.RuleId = rule.Id, .Message = message})
    End Function

End Class
