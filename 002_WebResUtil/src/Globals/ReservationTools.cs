/*
 * Maps four search filters to the name of a fixed site query. The name starts with "QryHookup"
 * when hookups are used and "QryShowAll" otherwise, then adds Access, Type and Location, in that
 * order, for each flag that is set.
 */
namespace WebRes.Util.Globals
{
    public class ReservationTools
    {
        public ReservationTools()
        {
        }

        /// <summary>
        /// All sixteen flag combinations are covered, so query is always assigned before the
        /// return. For example, UseHookup false, useAccess true, useType false and useLocation true
        /// give "QryShowAllAccessLocation".
        /// </summary>
        public static string GetSiteQuery(bool UseHookup, bool useAccess, bool useType, bool useLocation)
        {
            string query;
            if (UseHookup)
            {
                // The nesting tests useType before useAccess, but the names put Access before
                // Type, so hookup, access and type together give "QryHookupAccessType".
                if (useType)
                {
                    if (useAccess)
                    {
                        if (useLocation)
                        {
                            query = "QryHookupAccessTypeLocation";
                        }
                        else
                        {
                            query = "QryHookupAccessType";
                        }
                    }
                    else
                    {
                        if (useLocation)
                        {
                            query = "QryHookupTypeLocation";
                        }
                        else
                        {
                            query = "QryHookupType";
                        }
                    }
                }
                else
                {
                    // Without the type filter the name holds only the Access and Location parts
                    // that apply, and ends as plain "QryHookup" when neither is set.
                    if (useAccess)
                    {
                        if (useLocation)
                        {
                            query = "QryHookupAccessLocation";
                        }
                        else
                        {
                            query = "QryHookupAccess";
                        }
                    }
                    else
                    {
                        if (useLocation)
                        {
                            query = "QryHookupLocation";
                        }
                        else
                        {
                            query = "QryHookup";
                        }
                    }
                }
            }
            else
            {
                // Mirrors the hookup branch with the "QryShowAll" prefix, so any change to the
                // naming rule must be made in both halves.
                if (useType)
                {
                    if (useAccess)
                    {
                        if (useLocation)
                        {
                            query = "QryShowAllAccessTypeLocation";
                        }
                        else
                        {
                            query = "QryShowAllAccessType";
                        }
                    }
                    else
                    {
                        if (useLocation)
                        {
                            query = "QryShowAllTypeLocation";
                        }
                        else
                        {
                            query = "QryShowAllType";
                        }
                    }
                }
                else
                {
                    if (useAccess)
                    {
                        if (useLocation)
                        {
                            query = "QryShowAllAccessLocation";
                        }
                        else
                        {
                            query = "QryShowAllAccess";
                        }
                    }
                    else
                    {
                        if (useLocation)
                        {
                            query = "QryShowAllLocation";
                        }
                        else
                        {
                            // With no flag set the result is "QryShowAll".
                            query = "QryShowAll";
                        }
                    }
                }
            }
            return query;
        }
    }
}
