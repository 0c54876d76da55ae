/*
 * Turns a numeric login error code into a readable message using a fixed switch.
 */
namespace ProjectXVendor.API.REST.ErrorHandlers
{
    class ProjectXLoginErrorHandler : IProjectXErrorHandler
    {

        public string GetErrorDescription(int errorCode)
        {
            // Codes 1 through 7 have fixed texts. Zero, negative or any other code falls through
            // to "Unknown error".
            switch (errorCode)
            {
                case 1:
                    return "User not found";
                case 2:
                    return "Password verification failed";
                case 3:
                    return "Invalid credentials";
                case 4:
                    return "App not found";
                case 5:
                    return "App verification failed";
                case 6:
                    return "Invalid device";
                case 7:
                    // Code 7 tells the user that login stays blocked until the agreements are
                    // accepted on the web platform.
                    return "Login Blocked: Please log into the ProjectX web platform first to accept platform and data agreements";
                default:
                    return "Unknown error";
            }
        }
    }
}
