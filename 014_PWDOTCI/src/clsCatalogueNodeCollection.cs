using System;
using PWUtil3;
using PWID;
using PWCommon;


namespace PWDO_TCI
{
	/// <summary>
	/// Klasse für die Definition der Collection-Objects, die zur Verwaltung der individuellen Instanzen dienen
	/// </summary>
	public class clsCatalogueNodeCollection
		: clsPWBase, IPACTwareCatalogueNodeCollection
	{
		/// <summary>
		/// Nodes are keyed by their descriptor id.
		/// </summary>
		private clsCollection m_Col = null;

		
		/// <summary>
		/// Konstruktor
		/// </summary>
		public clsCatalogueNodeCollection()
			: base()
		{
			m_Col = new clsCollection();
		}
		
		
		/// <summary>
		/// Destructor
		/// </summary>
		protected override bool Dispose(bool disposing)
    	{
			bool success = false;

			try
			{
				modDebug.TraceIn();

				//Collectionobjekt entladen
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
		
		
		/// <summary>
		/// Node hinzufügen
		/// </summary>
		/// <returns></returns>
		internal bool Add(IPACTwareCatalogueNode node)
		{
			bool success = false;

			try
			{
				modDebug.TraceIn();

				// Unlike the project node collection, Add has no disposed check, so calling it
				// after Dispose throws and returns false.
				success = m_Col.Add(node, ((IPACTwareDescriptor) node).id, null, null);

				modDebug.TraceOut();
			}
			catch (System.Exception e)
			{
				modDebug.ShowExeption(e);
			}

			return success;
		}

		#region IPACTwareCatalogueNodeCollection_Members
		
		IPACTwareCatalogueNode PWID.IPACTwareCatalogueNodeCollection.Item(object index)
		{
			IPACTwareCatalogueNode node = null;

			try
			{
				modDebug.TraceIn();

				//wurde das Objekt schon entladen?
				if(!IsDisposed)
				{
					// Returns null once disposed or when the index is not found.
					node = m_Col.Item(index, null) as IPACTwareCatalogueNode;
				}
				modDebug.TraceOut();
			}
			catch (System.Exception e)
			{
				modDebug.ShowExeption(e);
			}

			return node;
		}



		int PWID.IPACTwareCatalogueNodeCollection.Count
		{
			get
			{
				int count = 0;

				//wurde das Objekt schon entladen?
				if(!IsDisposed)
				{
					// Reports 0 after disposal instead of failing.
					count = (int) m_Col.Count;
				}

				return count;
			}
		}
		#endregion
	}
}
