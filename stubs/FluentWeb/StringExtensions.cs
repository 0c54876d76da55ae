// Stand-in for the FluentWeb library: the string extensions that start a request from a path.
using System.Net.Http;

namespace FluentWeb.Extensions
{
    public static class StringExtensions
    {
        public static FluentRequest Get(this string path) => new FluentRequest(path, HttpMethod.Get);

        public static FluentRequest Post(this string path) => new FluentRequest(path, HttpMethod.Post);
    }
}
