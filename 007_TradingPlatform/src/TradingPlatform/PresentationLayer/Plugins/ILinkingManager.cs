using System;
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Shares state between linked plugins. Each state is stored per LinkingColor and LinkingScope
    /// pair, and colors are added, updated and removed by string id.
    /// </summary>
    public interface ILinkingManager
    {
        #region Scopes Properties

        /// <summary>
        /// Contains all <see cref="LinkingScope"/> items added to the app. 
        /// </summary>
        LinkingScope[] AllScopes { get; }

        #endregion

        #region Colors Properties

        /// <summary>
        /// Contains all <see cref="LinkingColor"/> added to the app. 
        /// </summary>
        LinkingColor[] AllColors { get; }

        #endregion

        #region Events

        /// <summary>
        /// Occures when <see cref="LinkingColor"/> state was changed at any scope.
        /// </summary>
        event EventHandler<LinkingParametersEventArgs> StateChanged;

        /// <summary>
        /// Occures when specific linking color parameters were updated.
        /// </summary>
        event EventHandler<LinkingEventArgs> ColorUpdated;

        /// <summary>
        /// Occurs when a linking color is removed. The same argument type is used as for
        /// ColorUpdated.
        /// </summary>
        event EventHandler<LinkingEventArgs> ColorRemoved;

        #endregion

        #region Methods

        /// <summary>
        /// Gets <see cref="LinkingColor"/> state (last state value) by color index and scope.
        /// Returns NULL when state value was not found.
        /// </summary>
        /// <param name="color"><see cref="LinkingColor"/></param>
        /// <param name="scope"><see cref="LinkingScope"/></param>
        /// <param name="value">Gets value of state property if it was successfully retrieved.</param>
        bool TryGetLinkingState(LinkingColor color, LinkingScope scope, out object value);

        /// <summary>
        /// Updates <see cref="LinkingColor"/> state at specified scope and invokes <see cref="StateChanged"/> event.
        /// </summary>
        /// <param name="color"><see cref="LinkingColor"/></param>
        /// <param name="scope"><see cref="LinkingScope"/></param>
        /// <param name="argument">Custom argument object. Can be NULL value.</param>
        void UpdateLinkingState(LinkingColor color, LinkingScope scope, object argument);

        /// <summary>
        /// Creates a linking color from a display name and a Color. Later calls address it by its
        /// string id, not by this name.
        /// </summary>
        void AddLinkingColor(string name, Color color);

        /// <summary>
        /// Removes the linking color with the given id. Subscribers learn of it through
        /// ColorRemoved.
        /// </summary>
        void RemoveLinkingColor(string colorId);

        /// <summary>
        /// Changes the name and color of an existing linking color. Subscribers learn of it through
        /// ColorUpdated.
        /// </summary>
        void UpdateLinkingColor(string colorId, string name, Color color);

        #endregion
    }
}
