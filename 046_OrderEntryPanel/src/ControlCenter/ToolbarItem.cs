/*
 * Describes one toggleable toolbar element by id and display name, with optional delegates that
 * read and change its visibility; Id and Name are fixed at construction.
 */
using System;

namespace ControlCenter
{
    class ToolbarItem
    {
        public ToolbarItem(string itemId, string name)
        {
            this.Id = itemId;
            this.Name = name;
        }
        
        public Func<bool> GetVisibleState 
        { 
            get;
            set; 
        }
        
        public Action<bool> SetVisibility
        {
            get; 
            set;
        }

        public string Id 
        { 
            get; 
            private set;
        }

        public string Name 
        { 
            get; 
            private set; 
        }
    }
}
