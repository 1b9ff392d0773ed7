/*
 * Exposes a data set's DataSetState, an event raised with DataSetChangedEventArgs, and a text
 * describing validity.
 */
using System;
using Ixmetia.DTMKit.FDT;

namespace Ixmetia.DTMKit.DeviceDescription
{
    public delegate void DataSetStateChangedEventHandler(object sender, DataSetChangedEventArgs e);

    public interface IParameterDataSetBase
    {
        DataSetState DataSetState { get; }
        event DataSetStateChangedEventHandler DataSetStateChangedEvent;
        String ValidityInfo { get; }
    }
}
