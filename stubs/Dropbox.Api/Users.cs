// Stand-in for Dropbox.Api.Users: the account call of the Dropbox client, which fails, as there is
// no connection.
using System.Threading.Tasks;

namespace Dropbox.Api.Users
{
    public class UsersRoutes
    {
        internal UsersRoutes() { }

        public Task<FullAccount> GetCurrentAccountAsync()
        {
            return DropboxClient.Call<FullAccount>();
        }
    }

    public class FullAccount
    {
        public string Email { get; set; }
    }
}
