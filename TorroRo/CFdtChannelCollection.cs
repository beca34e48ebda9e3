using System;
using System.Collections;
using System.Runtime.InteropServices;
using Jigfdt.Fdt100;

namespace TorroRo
{
	[ClassInterface(ClassInterfaceType.None),
	ProgId("Jigfdt.ChannelCollection.100"),
	ComSourceInterfaces(typeof(IFdtChannelCollection))]
	public partial class CFdtChannelCollection : ReadOnlyCollectionBase, IFdtChannelCollection
	{
		// This class is a customized ReadOnlyCollection and is not actually in the FDT 1.0 specification.
		// This class is required for the propery Channels in the IFdtChannel interface to work.
		#region IFdtChannelCollection Members

		int Jigfdt.Fdt100.IFdtChannelCollection.Count
		{
			get
			{
				return this.Count;
			}
		}

		/// <summary>
		/// Looks up a channel by channel id when aIndex is a string, otherwise by one-based
		/// position. Both paths end in the same range check, so a missing key (-1) and a bad
		/// position raise the same exception.
		/// </summary>
		Jigfdt.Fdt100.IFdtChannel Jigfdt.Fdt100.IFdtChannelCollection.get_Item(ref object aIndex)
		{
			int i = -1;

			if (aIndex.GetType() == typeof(String))
			{
				i = m_Keys.IndexOf(aIndex);
			}
			else
			{
				try
				{
					// Position is one-based for COM clients, so 1 maps to InnerList[0] and 0 maps
					// to -1, which is rejected below.
					i = System.Convert.ToInt32(aIndex) - 1;
				}
				catch(InvalidCastException e)
				{
					throw new ArgumentException("Index must be a string or an integer value.", "aIndex", e);
				}
			}
				   
			if (i < 0 ||
				i >= InnerList.Count)
			{
				throw new ArgumentOutOfRangeException("aIndex", aIndex, "Index is out of range or key was not found.");
			}

			return (Jigfdt.Fdt100.IFdtChannel)InnerList[i];
		}

		System.Collections.IEnumerator Jigfdt.Fdt100.IFdtChannelCollection.GetEnumerator()
		{			
			return this.GetEnumerator();
		}

		#endregion

		#region Construction

		// Channel ids, at the same positions as their channels in InnerList.
		private ArrayList m_Keys;

		public CFdtChannelCollection()
		{
			m_Keys = new ArrayList();
		}
		#endregion

		#region Internal Functions

		public void AddChannel(IFdtChannel aChannel, string aChannelId)
		{
			if (m_Keys.Contains(aChannelId))
			{
				throw new ArgumentException("Key is already in collection.", "aChannelId");
			}		

			// Channel and id are added at the same index so that an id's position in m_Keys is the
			// position of its channel.
			InnerList.Add(aChannel);
			m_Keys.Add(aChannelId);
		}
		#endregion
	}
}
