using System.Collections.Generic;

namespace Teltatro.Pool.DBPool
{
    /// <summary>
    /// Define connection to SQL server contracts.
    /// </summary>
    public interface IPoolBaseList
    {
        /// <summary>
        /// Implementations report failures by return value or defaults, not by exceptions.
        /// </summary>
        List<T> GetItems<T>();
        T GetItemById<T>(int id);
        bool AddNewItem<T>(T item);
        bool DeleteItem(int itemId);
        bool UpdateItem<T>(T item);
        /// <summary>
        /// Not every implementation supports all members; CPoolUsers throws for add, delete and
        /// copy.
        /// </summary>
        bool CopyItem<T>(T item);
    }
}
