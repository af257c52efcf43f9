using auditDAO.Records;
using System;
using System.Collections.Generic;

namespace AMEngine.Helper
{
    public partial class ContainerFunctions
    {
        // <UserID, UserRecord>
        public static Dictionary<Guid, UsersRecord> DictUsers;
        // <UsergroupID, UsergroupRecord>
        public static Dictionary<Guid, UsergroupsRecord> DictUsergroups;
    }
}
