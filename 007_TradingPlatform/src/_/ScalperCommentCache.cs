/*
 * Maps each symbol to its collection of price comments and persists the whole map as hidden
 * setting groups. The getter emits one numbered group per symbol, holding the symbol item and a
 * nested group of that symbol's comment settings. The setter matches groups by name prefix, reuses
 * any collection already cached for the symbol, and loads the nested settings into it. Dispose
 * disposes every collection before clearing, while 냎 only clears.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace 너
{
   internal class ScalperCommentCache : ICustomizable, IDisposable
   {
      public IDictionary<Symbol, ScalperSymbolComments> CacheBySymbol { get; private set; }
      public ScalperCommentCache()
      {
         CacheBySymbol = new Dictionary<Symbol, ScalperSymbolComments>();
      }

      public IList<SettingItem> Settings
      {
         get
         {
            IList<SettingItem> result = new List<SettingItem>();

            // The counter gives unique group names in enumeration order, such as prefix plus 0, 1
            // and 2 for three symbols.
            Int32 number = 0;
            foreach (var kvp in CacheBySymbol)
            {
               result.Add(new SettingItemGroup($"{g.qf.낒남()}{number++}", new List<SettingItem>
               {
                  new SettingItemSymbol(g.qf.넄(), kvp.Key)
                  {
                     VisibilityMode = VisibilityMode.Invisible
                  },
                  new SettingItemGroup(g.qf.낒낺(), kvp.Value.Settings)
                  {
                     VisibilityMode = VisibilityMode.Invisible
                  },
               })
               {
                  VisibilityMode = VisibilityMode.Invisible
               });
            }

            return result;
         }

         set
         {
            foreach (SettingItem item in value)
            {
               // A substring match with case ignored, so any item whose name contains the prefix
               // is treated as a symbol group.
               if (item.Name.Contains(g.qf.낒남(), StringComparison.InvariantCultureIgnoreCase))
               {
                  var settings = item.Value as IList<SettingItem>;
                  if (settings != null)
                  {
                     var itemSymbol = settings.GetItemByName(g.qf.넄()) as SettingItemSymbol;
                     if (itemSymbol != null)
                     {
                        var itemComments = settings.GetItemByName(g.qf.낒낺()).Value as IList<SettingItem>;
                        if (itemComments != null)
                        {
                           Symbol symbol = itemSymbol.Value as Symbol;
                           if (symbol != null)
                           {
                              // Reusing an existing entry merges the loaded comments into the
                              // comments it already holds instead of replacing them.
                              if (!CacheBySymbol.TryGetValue(symbol, out var cache))
                              {
                                 cache = new ScalperSymbolComments(symbol);
                              }
                              cache.Settings = itemComments;
                              CacheBySymbol[symbol] = cache;
                           }
                        }
                     }
                  }
               }
            }
         }
      }

      public Boolean 낿(Symbol symbol, out ScalperSymbolComments cache)
      {
         return CacheBySymbol.TryGetValue(symbol, out cache);
      }

      /// <summary>
      /// Drops every entry without calling Dispose on them, unlike Dispose below.
      /// </summary>
      public void 냎()
      {
         CacheBySymbol.Clear();
      }

      public void Dispose()
      {
         foreach (var item in CacheBySymbol.Values)
            item.Dispose();

         CacheBySymbol.Clear();
      }
   }
}
