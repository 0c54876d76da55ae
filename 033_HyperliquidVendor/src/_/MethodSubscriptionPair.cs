/*
 * Immutable pair of a method value and a subscription value with value equality, so two pairs
 * holding equal members count as the same key in a dictionary or set.
 */
namespace 낣
{
	internal sealed class MethodSubscriptionPair<TMethod, TSubscription>
	{
		private readonly TMethod methodValue;

		private readonly TSubscription subscriptionValue;

		public TMethod method => methodValue;

		public TSubscription subscription => subscriptionValue;

		public MethodSubscriptionPair(TMethod method, TSubscription subscription)
		{
			methodValue = method;
			subscriptionValue = subscription;
		}

		public override bool Equals(object value)
		{
			MethodSubscriptionPair<TMethod, TSubscription> other;
			// A reference match returns true at once. Otherwise a null or non-pair argument is
			// unequal, and both members are compared with their types' default comparers.
			return this == (other = value as MethodSubscriptionPair<TMethod, TSubscription>) || (other != null && global::System.Collections.Generic.EqualityComparer<TMethod>.Default.Equals(methodValue, other.methodValue) && global::System.Collections.Generic.EqualityComparer<TSubscription>.Default.Equals(subscriptionValue, other.subscriptionValue));
		}

		public override int GetHashCode()
		{
			// Combines both members' default hash codes with fixed multipliers, so pairs that are
			// equal under Equals always get the same hash; null members are accepted.
			return (unchecked(-2007047606 * -1521134295) + global::System.Collections.Generic.EqualityComparer<TMethod>.Default.GetHashCode(methodValue)) * -1521134295 + global::System.Collections.Generic.EqualityComparer<TSubscription>.Default.GetHashCode(subscriptionValue);
		}

		public override string ToString()
		{
			// The ?. calls let a null member be formatted as empty text.
			return string.Format(a.m.낿(), methodValue?.ToString(), subscriptionValue?.ToString());
		}
	}
}
