using System.Runtime.CompilerServices;

namespace PelbeFen
{
    /// <summary>
    /// Roles defined by RallaTix and applicable for the current operation, such as WSUS management, WSUS only view, etc.
    /// </summary>
    public enum VelverenRole
    {
        /// <summary>
        /// The local machine administrator, such as the current user is a member of Administrators.
        /// This role can perform any task regardless if another role is missing.
        /// </summary>
        [VelverenRoleInfo("Local Administrator", "Highest level of control. Bypasses all other role checks and can perform any operation in the VELVEREN data directory, including modifying product inclusion lists, framework release definitions, and configurations.")]
		LocalAdmin,
        /// <summary>
        /// As a member of this Active Directory group, can read WSUS database including products and update IDs.
        /// </summary>
        [VelverenRoleInfo("WSUS Reader", "Allows reading WSUS product and update IDs, and evaluating deployments. Cannot modify WSUS configurations or deployments.")]
		WsusRead,
        /// <summary>
        /// As a member of this Active Directory group, can read, update, create, delete databases within WSUS.
        /// </summary>
        [VelverenRoleInfo("WSUS Writer", "Allows full WSUS management including creating, modifying, approving, and deleting deployments and groups.")]
		WsusWrite,
        /// <summary>
        /// As a member of this Active Directory group, can read ConfigMgr databases within SQL.
        /// </summary>
        [VelverenRoleInfo("ConfigMgr Reader", "Allows reading ConfigMgr deployment and rollout state. Cannot create, modify, or remove applications, deployments, or rollouts.")]
		ConfigMgrRead,
        /// <summary>
        /// As a member of this Active Directory group, can read, update, create, delete databases within ConfigMgr.
        /// </summary>
        [VelverenRoleInfo("ConfigMgr Writer", "Allows full ConfigMgr management including creating, modifying, and removing applications, deployments, supersedences, and rollouts.")]
		ConfigMgrWrite,
        /// <summary>
        /// As a member of this Entra ID role, can read Intune apps and licenses.
        /// </summary>
        [VelverenRoleInfo("Intune Reader", "Allows reading Microsoft Intune applications, deployments, and supersedences. Cannot create, modify, or remove anything.")]
		IntuneRead,
        /// <summary>
        /// As a member of this Entra ID role, can read, update, create, deletes apps and licenses in Intune.
        /// </summary>
        [VelverenRoleInfo("Intune Writer", "Allows full Microsoft Intune management including publishing applications, creating deployments, and configuring supersedences.")]
		IntuneWrite,
        /// <summary>
        /// As a member of these Active Directory groups, can read the staged content files stored in the VELVEREN data directory.
        /// </summary>
        [VelverenRoleInfo("Staged Content Reader", "Allows viewing the list of staged content files and checking available disk space. Cannot upload or delete files.")]
        StagedContentRead,
        /// <summary>
        /// As a member of these Active Directory groups, can read, upload, and delete the staged content files in the VELVEREN data directory.
        /// </summary>
        [VelverenRoleInfo("Staged Content Writer", "Allows full staged content management including uploading new files, viewing existing files, and deleting staged content files.")]
        StagedContentReadWrite,
	}
}
