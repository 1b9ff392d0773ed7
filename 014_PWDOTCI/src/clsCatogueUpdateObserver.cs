using System;
using Microsoft.Win32;
using PWCommon;

namespace PWDO_TCI
{
	/// <summary>
	/// Klasse für die Behandlung der Events im Zusammenhang mit Anmelden und abmelden
	/// ist gleichzeitig auch Objekt-Handler der Subsribe-Mitteilungen
	/// </summary>
	public class clsCatogueUpdateObserver
		: PWUtil3.clsPWBase, PWID.IPACTwareActionEvents
	{

		//PACTware BusinessObject
		PWID.IPACTwareKernel m_PWBO = null;

		/// <summary>
		/// Initialisierung
		/// </summary>
		/// <returns></returns>
		public clsCatogueUpdateObserver(PWID.IPACTwareKernel pwbo)
		{
			// Registers at construction, so each instance must be disposed to be removed from the
			// kernel's event sinks.
			m_PWBO = pwbo;

			//Anmeldung an den Mitteilungsdienst von PROFIT
			((PWID.IPACTwareAction) m_PWBO).AddEventSink(this);
		}
		
		/// <summary>
		/// Anmeldung abmelden
		/// </summary>
		/// <returns></returns>
		protected override bool Dispose(bool disposing)
		{
			bool success = false;
			
			try
			{
				modDebug.TraceIn();
				
				//from DLL?
				if (disposing)
				{
					//Abmeldung am Mitteilungsdienst
					((PWID.IPACTwareAction) m_PWBO).RemoveEventSink(this); 
				}
				
				m_PWBO = null;
				success = true;
				
				modDebug.TraceOut();
			}
			catch(System.Exception e)
			{
				modDebug.ShowExeption(e);
			}
			
			return success;
		}

		#region clsFunctions

        /// <summary>
        /// Currently does nothing, so a successful catalogue scan has no effect here.
        /// </summary>
        void UpdateTCIRegistry()
        {
        }
		#endregion

		#region IPACTwareActionEvents_Members

		void PWID.IPACTwareActionEvents.OnSaveProject()
		{
			//nothing
		}

		void PWID.IPACTwareActionEvents.OnNewProject(bool success)
		{
			//nothing
		}

		void PWID.IPACTwareActionEvents.OnScanDeviceCatalgue(bool success)
		{

			try
			{
				modDebug.TraceIn();			

				//not disposed
				if(!IsDisposed)
				{
					if (success)
					{
						UpdateTCIRegistry();
					}
				}

				modDebug.TraceOut();
			}
			catch(System.Exception e)
			{
				modDebug.ShowExeption(e);
			}

		}

		void PWID.IPACTwareActionEvents.OnChangeState(string id, bool state)
		{
			//nothing
		}

		bool PWID.IPACTwareActionEvents.ScanDeviceCatalogueValid()
		{
			// Always allows the catalogue scan.
			return true;//nothing
		}

		void PWID.IPACTwareActionEvents.OnOpenProject(bool success)
		{
			//not used
		}

		#endregion

	}
}
