/*
 * Checks the CGDCComm adapter lifecycle: connecting before initialization fails, initialization
 * rejects an entry whose usbNo was changed to 7, and an unchanged entry from AdapterInfo
 * initializes, connects with firmware downloaded and logged in, then disconnects.
 */
using SYSALIXCommDrv;
using Xunit;

public class CommDriverTests
{
    [Fact]
    public void AdapterMustBeInitializedAtAScannedPort()
    {
        var driver = new CGDCComm();
        Assert.Equal(CGDCComm.ADAPTER_NOT_INITIALIZED, driver.ConnectAdapter());
        var adapter = driver.AdapterInfo[0];
        adapter.usbNo = 7;
        Assert.Equal((int)CGDCComm.SysalixEventCode.SYSALIX_ERROR_UNKNOWN_USB_ADDRESS, driver.InitializeAdapter(adapter));

        var ready = new CGDCComm();
        Assert.Equal(CGDCComm.NO_ERROR, ready.InitializeAdapter(ready.AdapterInfo[0]));
        Assert.Equal(CGDCComm.NO_ERROR, ready.ConnectAdapter());
        var status = ready.GetConnectionStatus();
        Assert.True(status.AdapterConnected && status.FwDwnlDone && status.AdapterLoggedIn && !status.FwDwnlFailed);
        Assert.Equal(CGDCComm.NO_ERROR, ready.DisconnectAdapter());
        Assert.False(ready.GetConnectionStatus().AdapterLoggedIn);
        ready.UninitializeAdapter();
    }
}
