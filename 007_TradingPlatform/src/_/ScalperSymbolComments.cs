/*
 * Stores one symbol's price comments in a two-level map: the outer key is the ladder row price and
 * the inner sorted list is keyed by each comment's exact price. When a custom tick size is on,
 * 낿(model) regroups the comments into rows rounded to that tick, and otherwise it gives each exact
 * price its own row. The add and remove method, the lookup and the settings round trip all key
 * rows and entries by the price passed in. The settings getter flattens every comment into a
 * numbered hidden group that carries its exact price, and the setter rebuilds one row per exact
 * price.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace 너
{
   internal class ScalperSymbolComments : ICustomizable, IDisposable
   {
      public Symbol Symbol { get; private set; }

      /// <summary>
      /// For example, if 10.1 and 10.2 both round to 10.0, row 10.0 holds both comments, sorted by
      /// their exact prices.
      /// </summary>
      public IDictionary<Double, SortedList<Double, ScalperComment>> CommentsByPrice { get; private set; }

      public ScalperSymbolComments(Symbol symbol)
      {
         Symbol = symbol;
         CommentsByPrice = new Dictionary<Double, SortedList<Double, ScalperComment>>();
      }

      /// <summary>
      /// when O_______O -> O___O 
      /// </summary>
      public void 낿(DOMDataModelBase model)
      {
         // Each comment keeps its exact price as the inner key, so regrouping under another tick
         // size, or back to none, starts from the original prices.
         if (model.UseCustomTickSize)
         {
            Dictionary<Double, SortedList<Double, ScalperComment>> comments = new Dictionary<Double, SortedList<Double, ScalperComment>>();

            foreach (var comment in CommentsByPrice.Values)
               foreach (var kvp in comment)
               {
                  Double roudedPrice = model.Symbol.RoundPriceToTickSize(kvp.Key, (Double)model.CustomTickSize);
                  if (!comments.ContainsKey(roudedPrice))
                     comments[roudedPrice] = new SortedList<Double, ScalperComment>();

                  comments[roudedPrice][kvp.Key] = kvp.Value;
               }

            CommentsByPrice.Clear();
            CommentsByPrice = comments;
         }
         else
         {
            Dictionary<Double, SortedList<Double, ScalperComment>> comments = new Dictionary<Double, SortedList<Double, ScalperComment>>();
            // Without a custom tick, every comment gets a one-entry row keyed by its exact price.
            foreach (var commentA in CommentsByPrice.Values)
               foreach (var kvp in commentA)
                  comments[kvp.Key] = new() { { kvp.Key, kvp.Value } };

            CommentsByPrice.Clear();
            CommentsByPrice = comments;
         }
      }

      public void 낿(Double price, ScalperComment comment)
      {
         // A null comment or one with empty text removes the entry whose exact price equals the
         // row price, and drops the row once it is empty. Otherwise the comment is stored under
         // that same price at both levels.
         if (comment == null || String.IsNullOrEmpty(comment.Comment))
         {
            if (CommentsByPrice.ContainsKey(price))
            {
               CommentsByPrice[price].Remove(price);
               if (CommentsByPrice[price].Count == 0)
                  CommentsByPrice.Remove(price);
            }
         }
         else
         {
            if (!CommentsByPrice.ContainsKey(price))
               CommentsByPrice[price] = new SortedList<Double, ScalperComment>();

            CommentsByPrice[price][price] = comment;
         }
      }

      /// <summary>
      /// try to find the comment; if isLastObsolete & not found, use first item
      /// </summary>
      /// <param name="isLastObsolete">if true, the first comment at that price is used when there is none for the exact price</param>
      public Boolean 낿(Double price, Boolean isLastObsolete, out ScalperComment result)
      {
         // An exact match wins first. With the flag set, the lowest-priced comment in the row is
         // used instead, so a lookup of 10.0 on a row holding 10.1 and 10.3 returns the 10.1
         // comment.
         result = null;

         if (CommentsByPrice.TryGetValue(price, out var comments))
         {
            if (comments.TryGetValue(price, out result))
               return true;

            if (isLastObsolete && comments.Count > 0)
            {
               result = comments.Values[0];
               return true;
            }
         }

         return false;
      }

      public IList<SettingItem> Settings
      {
         get
         {
            IList<SettingItem> result = new List<SettingItem>
            {
               new SettingItemSymbol(g.qf.넄(), Symbol)
               {
                  VisibilityMode = VisibilityMode.Invisible
               }
            };

            // Numbering runs across all rows, so every comment group name is unique.
            Int32 number = 0;

            foreach (var comments in CommentsByPrice.Values)
            {
               foreach (var kvp in comments)
               {
                  var group = new SettingItemGroup($"{g.qf.낒낚()}{number++}", kvp.Value.Settings)
                  {
                     VisibilityMode = VisibilityMode.Invisible
                  };
                  // The exact price is added to each group so the setter can restore the comment
                  // at its own price.
                  group.AddItem(new SettingItemDouble(g.qf.낒냸(), kvp.Key)
                  {
                     VisibilityMode = VisibilityMode.Invisible
                  });

                  result.Add(group);
               }
            }

            return result;
         }

         // Restored comments are keyed by exact price only, so they stay ungrouped until 낿(model)
         // regroups them.
         set
         {
            foreach (var item in value)
            {
               if (item.Name == g.qf.넄())
                  Symbol = ((SettingItemSymbol)item).Value as Symbol;
               else
                if (item.Name.Contains(g.qf.낒낚(), StringComparison.InvariantCultureIgnoreCase))
               {
                  var settings = item.Value as IList<SettingItem>;
                  if (settings != null)
                  {

                     var itemPrice = settings.GetItemByName(g.qf.낒냸()) as SettingItemDouble;
                     if (itemPrice != null)
                     {
                        Double price = (Double)itemPrice.Value;
                        // A comment is created only when no row exists for that price. The
                        // settings are then applied to the entry at that price.
                        if (!CommentsByPrice.ContainsKey(price))
                        {
                           CommentsByPrice[price] = new SortedList<Double, ScalperComment>();
                           var comment = new ScalperComment(price);

                           CommentsByPrice[price][price] = comment;
                        }
                        CommentsByPrice[price][price].Settings = settings;
                     }
                  }
               }
            }
         }
      }

      /// <summary>
      /// Counts rows, not comments, so one row holding two comments counts as one.
      /// </summary>
      internal Int32 냎() => CommentsByPrice.Count;

      /// <summary>
      /// Removes the whole row keyed by the comment's price, including any other comments grouped
      /// in it.
      /// </summary>
      internal void 낿(ScalperComment comment)
      {
         CommentsByPrice.Remove(comment.Price);
      }

      /// <summary>
      /// Only releases the symbol reference. The stored comments and their brushes are left as they
      /// are.
      /// </summary>
      public void Dispose()
      {
         Symbol = null;
      }

      /// <summary>
      /// Empties each row's list before clearing the map itself.
      /// </summary>
      internal void 낰()
      {
         foreach (var kvp in CommentsByPrice.Values)
            kvp.Clear();

         CommentsByPrice?.Clear();
      }
   }
}
