/*
 * Adds a bulk add to Collection<T> and returns the same collection for chaining. Each item goes
 * through Add, so an ObservableCollection raises one change event per item.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Altaria.MIS.Tools.FanSelection.DesktopApp.Modules.Shared
{
    public static class CollectionExtensions
    {
        public static Collection<T> AddRange<T>(this Collection<T> collection, IEnumerable<T> items)
        {
            if (collection == null) throw new ArgumentNullException(nameof(collection));
            if (items == null) throw new ArgumentNullException(nameof(items));
            foreach (var item in items)
            {
                collection.Add(item);
            }

            return collection;
        }
    }
}
