/*
 * Hands a DataItem or an Exception to a callback on request.
 */
using System;

namespace KeyinWindow.Model
{
    public interface IDataService
    {
        void GetData(Action<DataItem, Exception> callback);
    }
}
