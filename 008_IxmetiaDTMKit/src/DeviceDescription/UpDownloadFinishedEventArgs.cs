namespace Ixmetia.DTMKit.DeviceDescription
{
    using System;

    /// <summary>
    /// Diese Klasse repräsentiert die Eventinformationen eines Up/Down- Loadevents.
    /// </summary>
    [Serializable]
    public class UpDownloadFinishedEventArgs : EventArgs
    {
        /// <summary>
        /// Uuid identifies the finished job and is compared against the ids stored by the
        /// subscriber; IsUpload and IsCyclic tell upload, download and cyclic upload apart.
        /// </summary>
        public UpDownloadFinishedEventArgs(string uuid, bool isUpload, bool isCyclic)
        {
            Uuid = uuid;
            IsUpload = isUpload;
            IsCyclic = isCyclic;
        }

        /// <summary>
        /// Die Id des angeforderten Up/DownLoads.
        /// </summary>
        /// <value></value>
        public string Uuid { get; private set; }

        /// <summary>
        /// Gibt an ob es sich um einen Upload handelt.
        /// </summary>
        /// <value></value>
        public bool IsUpload { get; private set; }

        /// <summary>
        /// Gibt an ob es sich um einen zyklischen Upload handelt.
        /// </summary>
        /// <value></value>
        public bool IsCyclic { get; private set; }
     }
}
