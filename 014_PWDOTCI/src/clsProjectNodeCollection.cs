using System;
using PWUtil3;
using PWID;
using PWCommon;

namespace PWDO_TCI
{
	///<summary>
	///Klasse für die Definition der Collection-Objects, die zur Verwaltung der individuellen Instanzen dienen
	///</summary>
	public class clsProjectNodeCollection
		: clsPWBase, IPACTwareProjectNodeCollection
	{
		/// <summary>
		/// Nodes are keyed by descriptor id, so the same id cannot be held twice.
		/// </summary>
		private clsCollection m_Col = null;

		///<summary>
		///Konstruktor
		///</summary>
		public clsProjectNodeCollection() : base()
		{
			m_Col = new clsCollection();
		}
		

		///<summary>
		///Destructor
		///</summary>
		protected override bool Dispose(bool disposing)
		{
			bool success = false;

			try
			{
				modDebug.TraceIn();


				m_Col = null;

				success = true;

				modDebug.TraceOut();
			}
			catch (System.Exception e)
			{
				modDebug.ShowExeption(e);
			}

			return success;

		}
		///<summary>
		///Kanal hinzufügen
		///skip if node is already in collection		
		///</summary>
		internal bool Add(IPACTwareProjectNode node)
		{
			bool success = false;

			try
			{
				modDebug.TraceIn();

				//not disposed
				if (!IsDisposed)
				{
					// Returns false without changing the collection after disposal or when the id
					// is already present.
					success = m_Col.Add(node, ((IPACTwareDescriptor) node).id, null, null);
				}

				modDebug.TraceOut();
			}
			catch (System.Exception e)
			{
				modDebug.ShowExeption(e);
			}

			return success;
		}

		///<summary>
		///Node entfernen
		///Return true if removed
		///</summary>
		internal bool Remove(IPACTwareProjectNode node)
		{
			bool success = false;
			
			try
			{
				modDebug.TraceIn();

				//not disposed
				if (!IsDisposed)
				{
					// Removal is by id, so any node with the same id removes the stored entry.
					success = m_Col.Remove(((IPACTwareDescriptor) node).id);
				}
				
				modDebug.TraceOut();
			}
			catch (System.Exception e)
			{
				modDebug.ShowExeption(e);
			}
			
			return success;
		}

		#region IPACTwareProjectNodeCollection_Members

		IPACTwareProjectNode PWID.IPACTwareProjectNodeCollection.Item(object index)
		{
			IPACTwareProjectNode l_retval = null;

			try
			{
				modDebug.TraceIn();

				//not disposed
				if (!IsDisposed)
				{
					// Returns null after disposal or for an unknown index or key.
					l_retval = m_Col.Item(index, null) as IPACTwareProjectNode;
				}
				
				modDebug.TraceOut();
			}
			catch (System.Exception e)
			{
				modDebug.ShowExeption(e);
			}

			return l_retval;
		}

		int PWID.IPACTwareProjectNodeCollection.Count
		{
			get
			{
				int l_retval = 0;

				//not disposed
				if (!IsDisposed)
				{
					l_retval = (int) m_Col.Count;
				}
				
				return l_retval;
			}
		}
		#endregion
	}
}
