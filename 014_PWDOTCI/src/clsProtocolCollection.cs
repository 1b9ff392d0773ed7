using PWID;
using PWUtil3;

namespace PWDO_TCI
{
	/// <summary>
	/// The protocols a node supports or requires, keyed by their descriptor id, indexed from 1.
	/// </summary>
	public class clsProtocolCollection : clsPWBase, IPACTwareProtocolCollection
	{
		private clsCollection m_Col = new clsCollection();

		internal void Add(IPACTwareProtocol item)
		{
			m_Col.Add(item, ((IPACTwareDescriptor) item).id, null, null);
		}

		public int Count
		{
			get { return m_Col.Count; }
		}

		public IPACTwareProtocol Item(object index)
		{
			return (IPACTwareProtocol) m_Col.Item(index, null);
		}
	}
}
