// The namespaces the futures files import that hold nothing in the sources (their types stand elsewhere, under the
// names the code calls them by). Declared so the imports resolve.
namespace BinanceAPI.Enums { }
namespace BinanceVendor.Models { }
namespace BinanceVendor.Properties { }
namespace 낙.낭낭 { }
namespace 낒낳낒 { }
namespace BinanceVendor.Accounts { }
