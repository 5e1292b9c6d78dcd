// Stand-in for the Verifone payment terminal SDK (a device and its services), not the real library.
using System;
using System.Collections.Generic;

namespace VerifoneSdk;

/// <summary>
/// The program's link to one terminal. The terminal lives in this process: no network is used,
/// and the device address only tells one terminal from another.
/// </summary>
public sealed class PaymentSdk : IDisposable
{
    public PaymentSdk(string instanceId) => TransactionManager = new TransactionManager(instanceId);

    /// <summary>The stand-in writes no log; its own faults go to System.Diagnostics.Trace.</summary>
    public static void ConfigureLogFile(string path, int size) { }

    public static void ConfigureLogLevel(PsdkLogLevel level) { }

    /// <summary>The device last connected or chosen with UseDevice; null before either.</summary>
    public PsdkDeviceInformation DeviceInformation => TransactionManager.DeviceInformation;

    public TransactionManager TransactionManager { get; }

    /// <summary>
    /// Chooses the device for InitializeFromValues when it is given no address. The stand-in
    /// connects only there, whatever connectNow says.
    /// </summary>
    public void UseDevice(PsdkDeviceInformation device, bool connectNow) => TransactionManager.Select(device);

    /// <summary>
    /// Keeps the listener and connects to the device that DEVICE_ADDRESS_KEY names. The outcome
    /// reaches the listener as the Status "STATUS_INITIALIZED", with StatusCode 0 when connected.
    /// </summary>
    public Status InitializeFromValues(CommerceListener2 listener, Dictionary<string, string> values)
    {
        string address = null;
        string connectionType = null;
        values?.TryGetValue("DEVICE_ADDRESS_KEY", out address);
        values?.TryGetValue("DEVICE_CONNECTION_TYPE_KEY", out connectionType);
        return TransactionManager.Initialize(listener ?? throw new ArgumentNullException(nameof(listener)), address, connectionType);
    }

    /// <summary>Disconnects; the listener then receives the Status "STATUS_TEARDOWN".</summary>
    public void TearDown() => TransactionManager.Stop(false);

    /// <summary>
    /// Disconnects, reporting only a keypad prompt on screen as cancelled, and refuses later
    /// requests.
    /// </summary>
    public void Dispose() => TransactionManager.Stop(true);
}

public sealed class PsdkDeviceInformation
{
    internal PsdkDeviceInformation(string address) => Address = address;

    public string Address { get; }
}

public sealed class LoginCredentials
{
    private LoginCredentials() { }

    public static LoginCredentials Create() => new LoginCredentials();

    public string UserId { get; set; } = string.Empty;

    public string Password { get; set; } = string.Empty;

    public string ShiftNumber { get; set; } = string.Empty;

    /// <summary>When empty, the terminal's own merchant id is used.</summary>
    public string MerchantId { get; set; } = string.Empty;
}
