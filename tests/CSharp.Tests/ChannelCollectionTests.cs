/*
 * Checks that CFdtChannelCollection, used through the IFdtChannelCollection interface, resolves
 * get_Item either by a channel id string or by a one-based integer position, and rejects bad keys
 * and duplicate ids.
 */
using System;
using Jigfdt.Fdt100;
using TorroRo;
using Xunit;

public class ChannelCollectionTests
{
    /// <summary>
    /// Minimal channel with fixed results; the assertions only compare instances by reference, not
    /// by anything these members return.
    /// </summary>
    class Channel : IFdtChannel
    {
        public string GetChannelParameters(string parameterPath, string protocolId) { return ""; }
        public string GetChannelPath() { return ""; }
        public bool SetChannelParameters(string parameterPath, string protocolId, string xmlDocument) { return true; }
    }

    [Fact]
    public void ChannelsAreFoundByIdOrOneBasedPosition()
    {
        var first = new Channel();
        var second = new Channel();
        var collection = new CFdtChannelCollection();
        collection.AddChannel(first, "Channel1");
        collection.AddChannel(second, "Channel2");
        IFdtChannelCollection channels = collection;
        // Keys are boxed into object locals because get_Item takes its index by ref; position 1
        // must give the first channel added, while 0 and 3 fall outside 1..Count.
        object id = "Channel2", position = 1, zero = 0, unknown = "Channel3", beyond = 3, guid = Guid.Empty;

        Assert.Equal(2, channels.Count);
        Assert.Same(second, channels.get_Item(ref id));
        Assert.Same(first, channels.get_Item(ref position));
        Assert.Throws<ArgumentOutOfRangeException>(() => channels.get_Item(ref zero));
        Assert.Throws<ArgumentOutOfRangeException>(() => channels.get_Item(ref unknown));
        Assert.Throws<ArgumentOutOfRangeException>(() => channels.get_Item(ref beyond));
        // xUnit's Assert.Throws matches the exact exception type, so a Guid key must raise
        // ArgumentException itself, not its ArgumentOutOfRangeException subclass.
        Assert.Throws<ArgumentException>(() => channels.get_Item(ref guid));
        Assert.Throws<ArgumentException>(() => collection.AddChannel(new Channel(), "Channel1"));
        // Count still being 2 shows that the rejected duplicate id did not add the channel.
        Assert.Equal(2, channels.Count);
    }
}
