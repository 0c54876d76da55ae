/*
 * Base type for linking scopes, with one shared static instance each for symbol, account and order
 * parameters. Subclasses supply Id, Name and the default-enabled flag, and ToString returns Name.
 * Identity rests on Id: the typed Equals and GetHashCode both derive from it. Equals(object)
 * additionally requires the same runtime type.
 */
using System;

namespace TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes {
  public abstract class LinkingScope : IEquatable<LinkingScope> {
    private static readonly LinkingScope _symbol = new SymbolLinkingScope();
    private static readonly LinkingScope _account = new AccountLinkingScope();
    private static readonly LinkingScope _orderParameters = new OrderParametersLinkingScope();

    public static LinkingScope Symbol {
      get =>
        _symbol;
    }

    public static LinkingScope Account {
      get =>
        _account;
    }

    public static LinkingScope OrderParameters {
      get =>
        _orderParameters;
    }

    public abstract string Id {
      get;
    }

    public abstract string Name {
      get;
    }

    public abstract bool IsEnabledByDefault {
      get;
    }

    public override string ToString() {
      return Name;
    }

    #region Equals
    public bool Equals(LinkingScope other) {
      if (other is null) {
        return false;
      }

      if (ReferenceEquals(this, other)) {
        return true;
      }

      // Compares Id alone, so two scopes of different subclasses with equal Ids are equal through
      // IEquatable.
      return Id == other.Id;
    }

    public override bool Equals(object obj) {
      if (obj is null) {
        return false;
      }

      if (ReferenceEquals(this, obj)) {
        return true;
      }

      // Unlike the typed overload, differing runtime types are unequal here even when the Ids
      // match.
      if (obj.GetType() != this.GetType()) {
        return false;
      }

      return Equals((LinkingScope)obj);
    }

    public override int GetHashCode() {
      return Id.GetHashCode();
    }
    #endregion
  }
}
