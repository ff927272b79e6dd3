using System;
using System.Data;
using System.Data.SqlClient;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using PelveDor_RemotingChatAgent;

namespace NorvaZa {
    #region Connectivity interfaces
    #region  PelveDor_Select Query interfaces
    /// <summary>
    /// DD_SAFE: Defines the Query components' + Derived object functions
    /// </summary>
    public interface IB_Alt_Select
    {
        /// <summary>
        /// Each builder method returns IB_Alt_Select, so calls can be chained; the interface itself
        /// does not enforce any call order.
        /// </summary>
        string SelectCommand{get;}
        string LastError{get;}
        /// <summary>
        /// Overload taking both the row count and the number of rows to skip; the single-argument
        /// overload below takes only the count.
        /// </summary>
        IB_Alt_Select Limit(int count, int offset);
        IB_Alt_Select Limit(int count);
        IB_Alt_Select Order(string order);
        IB_Alt_Select Having(string having);
        IB_Alt_Select Group(string group);
        IB_Alt_Select Join(string name, string conditional, PelveDor_Query_SQLJoinTypes type);
        IB_Alt_Select Where(string where);
        /// <summary>
        /// Columns can be given as one string or as an array of names; both overloads return the
        /// same builder type.
        /// </summary>
        IB_Alt_Select Columns(string columns);
        IB_Alt_Select Columns(string[] columns);
        /// <summary>
        /// The From overloads mirror the Columns overloads, and the one-argument form names only
        /// the table.
        /// </summary>
        IB_Alt_Select From(string tablename, string columns);
        IB_Alt_Select From(string tablename, string[] columns);
        IB_Alt_Select From(string tablename); 
    }//: IB_Alt_Select
    #endregion

    #region PelveDor_Query interfaces
    /// <summary>
    /// DD_SAFE: Defines the Query's functions
    /// </summary>
    public interface IB_Alt_Query
    {
        IB_Alt_Select CreateSelect();
        IB_Alt_Query_Parameter CreateParameter();
        IB_Alt_Query_ParametersCollection CreateParametersCollection();

        /// <summary>
        /// Without a parameters collection, any values must already be part of the select text; the
        /// overload below supplies them separately.
        /// </summary>
        DataTable Execute(IB_Alt_Select select);
        DataTable Execute(IB_Alt_Select select, IB_Alt_Query_ParametersCollection parameters);
       
        ///
        /// <summary>
        /// Gets the last error indicating any exceptions.
        /// DD_SAFE
        /// </summary>
        ///
        string LastError
        {
            // Because Execute returns a DataTable, errors are reported through this property
            // rather than through the return type.
            get;
        }
    }//: IB_Alt_Query
    #endregion

    #region IB_Alt_Query_Parameter interface
    /// <summary>
    /// DD_SAFE: Defines the functions of Query Parameter
    /// </summary>
    public interface IB_Alt_Query_Parameter
    {
        object Value
        {
            get;
            set;
        }//* Value
        string ColumnName
        {
            get;
            set;
        }//* ColumnName
        /// <summary>
        /// Uses the ADO.NET System.Data.DbType enumeration, so the type is independent of any
        /// particular provider.
        /// </summary>
        DbType DbType
        {
            get;
            set;
        }//* DbType
    }//: IB_Alt_Query_Parameter
    #endregion

    #region IB_Alt_Query_ParametersCollection interface
    /// <summary>
    /// DD_SAFE: Defines the functions of Query Parameters collection
    /// </summary>
    public interface IB_Alt_Query_ParametersCollection
    {
        /// <summary>
        /// DD_SAFE: Adds a Parameter to the collection.
        /// </summary>
        void Add(IB_Alt_Query_Parameter iparam);
        /// <summary>
        /// Shortcut that takes the parameter's three properties directly instead of an object from
        /// CreateParameter.
        /// </summary>
        void Add(string columnName, object value, DbType dbType);
        /// <summary>
        /// Access is by position only; this contract has no lookup by column name.
        /// </summary>
        IB_Alt_Query_Parameter this[int Index]
        {
            get;
        }//* Default member
    }//: IB_Alt_Query_ParametersCollection
    #endregion
    #endregion

    #region DDaemon Service Agent
    /// <summary>
    /// DD_SAFE: DDaemon Service Agent. You can create and execute PelveDor queries that connect directly to the
    /// local database.
    /// </summary> 
    public interface IDDaemonAgent : ISynchronizeInvoke
    {
        /// <summary>
        /// ISynchronizeInvoke lets a plugin check InvokeRequired and use Invoke or BeginInvoke to
        /// run work on the agent's thread, which matters for the menu and button calls below
        /// because Windows Forms controls must be changed on the thread that owns them.
        /// </summary>
        IB_Alt_Query CreateQuery();
        int GetCurrUserID();
        string GetCurrUserLogin();
        bool IsCurrUserOSAuth();

        /// <summary>
        /// The name given here is the key that DeleteMenu takes later.
        /// </summary>
        ToolStripMenuItem AddMenu(string MenuName, string MenuText, Image Image_24, Image Image_32, Image Image_48);
        void DeleteMenu(string MenuName);
        /// <summary>
        /// The name given here is the key that DeleteButton takes later.
        /// </summary>
        ToolStripButton AddButton(string ButtonName, string ButtonText, Image Image_24, Image Image_32, Image Image_48);
        void DeleteButton(string ButtonName);
    }//: IDDaemonAgent
    #endregion

    #region DDaemon Plugin
    /// <summary>
    /// DD_SAFE: Defines the abstract members of a DDaemon Plugin. A DDaemon client can create a plugin
    /// to extend it's functionalities to meet specific business needs. 
    /// This interface specifies which members must be inherited by a plugin.
    /// </summary>
    public interface IDDaemonPlugin : IDisposable
    {
        /// <value>
        /// <para>
        /// DD_SAFE: Property that indicates the name of the plugin. 
        /// </para>
        /// </value>
        string Name
        {
            get;
        }

        /// <value>
        /// DD_SAFE: Informs the Description of the plugin to the DDaemon Eco Env. 
        /// </value>
        string Description
        {
            get;
        }

        /// <value>
        /// DD_SAFE: Indicates the version of the plugin to DDaemon. 
        /// </value>
        /// <remarks>
        /// The structure of the version number is as follows:
        ///        Major.Minor.MajorRev.MinorRev
        /// Which follows the rule, in sequence of importance, from left-to-right
        /// </remarks>
        Version Version
        {
            get;
        }

        /// <value>
        /// DD_SAFE: Provide name of the Plugin Developer
        /// </value>
        string AuthorName
        {
            get;
        }
        
        /// <summary>
        /// DD_SAFE: Allows DDaemon to make an interaction with the plugin.
        /// </summary>
        /// <param name="oAgent">
        /// The object that the plugin uses to communicate with DDaemon client.
        /// </param>
        void Initialize(IDDaemonAgent oAgent);

        /// <summary>
        /// DD_SAFE: Perform any plugin's setup operations
        /// </summary>
        void SetUp();

    }
    #endregion

    #region IDDaemonChatPlugin
    /// <summary>
    /// Defines the Event Handler delegates
    /// </summary>
    public delegate void _EventHandler(object sender, EventArgs e);
    /// <summary>
    /// Carries a UserStatusChangedEventArgs, unlike the plain EventArgs used by the connect and
    /// disconnect events.
    /// </summary>
    public delegate void _UserStatusChangeEventHandler(object sender, UserStatusChangedEventArgs e);

    /// <summary>
    /// DD_SAFE: Defines the abstract members of a Framework Manager Plugin. A Framework manager client can create a plugin
    /// to extend it's functionalities to meet other specific needs. 
    /// This interface specifies which members must be implemented by a plugin.
    /// </summary>
    public interface IDDaemonChatPlugin : IDDaemonPlugin, IDisposable
    {
        /// <summary>
        /// Given an OS Login or DDaemon Login name probe for that User's ID.
        /// </summary>
        /// <param name="LoginName">Login name to probe for User ID from.</param>
        /// <param name="blnIsOSLogin">Specifies whether the login name is an OS Login or a DDaemon login.</param>
        /// <returns>User's ID or -1 if the User could not be found.</returns>
        int GetContactID(string LoginName, bool blnIsOSLogin);
        /// <summary>
        /// A contact ID normally comes from GetContactID, so check for -1 before passing it here.
        /// </summary>
        UserStatus GetContactStatus(int ContactID);
        string GetContactName(int ContactID);

        //Start conversation session
        int StartConversation(int[] ContactIDList);

        //ShowUserList window
        void ShowUserList();

        //Chat Server Connected event
        event _EventHandler ChatSrvConnected;

        //Chat Server Disconnected event
        event _EventHandler ChatSrvDisconnected;

        //User logged on the Chat Server event
        event _UserStatusChangeEventHandler ChatSrvUserStatusChanged;

    }
    #endregion

}
