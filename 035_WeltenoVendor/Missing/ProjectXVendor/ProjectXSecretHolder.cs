using System.Linq;

namespace ProjectXVendor.API.Clients;

/// <summary>
/// The application id and secret key the client sends with its login and signs its requests with, held in parts as
/// character codes. The parts are not in the repository (hidden data): each part is a marker made from its own name.
/// </summary>
internal static class ProjectXSecretHolder
{
    public static readonly int[] FIRST_PART_APP_ID = Marker(nameof(FIRST_PART_APP_ID));
    public static readonly int[] SECOND_PART_APP_ID = Marker(nameof(SECOND_PART_APP_ID));
    public static readonly int[] THIRD_PART_APP_ID = Marker(nameof(THIRD_PART_APP_ID));
    public static readonly int[] FOURTH_PART_APP_ID = Marker(nameof(FOURTH_PART_APP_ID));
    public static readonly int[] FIFTH_PART_APP_ID = Marker(nameof(FIFTH_PART_APP_ID));
    public static readonly int[] FIRST_PART_SECRET_KEY = Marker(nameof(FIRST_PART_SECRET_KEY));
    public static readonly int[] SECOND_PART_SECRET_KEY = Marker(nameof(SECOND_PART_SECRET_KEY));
    public static readonly int[] THIRD_PART_SECRET_KEY = Marker(nameof(THIRD_PART_SECRET_KEY));
    public static readonly int[] FOURTH_PART_SECRET_KEY = Marker(nameof(FOURTH_PART_SECRET_KEY));
    public static readonly int[] FIFTH_PART_SECRET_KEY = Marker(nameof(FIFTH_PART_SECRET_KEY));

    private static int[] Marker(string name) => ("{" + name + "}").Select(c => (int)c).ToArray();
}
