namespace PWDO_TCI
{
	/// <summary>
	/// One persistent data entry of a node: the text stored for the descriptor with this id.
	/// </summary>
	internal class clsDataItem
	{
		private string	m_Text;
		private int		m_Tag;
		private string	m_Id;

		internal clsDataItem(string text, int tag, string id)
		{
			m_Text	= text;
			m_Tag	= tag;
			m_Id	= id;
		}

		internal string Text { get { return m_Text; } }
		internal int Tag { get { return m_Tag; } }
		internal string Id { get { return m_Id; } }
	}
}
