/*
 * Wraps a PublisherConnection for binding, exposing its fields as change-notifying properties and
 * validating the cloud connection name. A wrapper-only flag switches that validation on or off,
 * and changing the flag re-runs the check. UpdateConnection copies each field from another
 * connection, and ClearConnection feeds it a freshly constructed one. A connected state relaxes
 * the length and character rules on the name.
 */
using TordeNia;
using CalteVan.UIResources;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace CalteVan.Wrapper.SaaS
{
    public class PublisherConnectionWrapper : ModelWrapper<PublisherConnection>
    {
        /// <summary>
        /// This flag is held only in the wrapper, not in the model, and starts true, so the name is
        /// validated until a caller turns cloud use off.
        /// </summary>
        private bool _isCloudEnabled = true;

        /// <summary>
        /// Creates a new Publisher Connection wrapper
        /// </summary>
        /// <param name="model">Model to wrap</param>
        public PublisherConnectionWrapper(PublisherConnection model) : base(model)
        {
        }

        public bool IsCloudEnabled
        {
            get => _isCloudEnabled;
            set
            {
                _isCloudEnabled = value;
                // The CloudConnectionName rules in ValidateProperty return nothing while this flag
                // is false, so the name is checked again whenever the flag changes.
                Revalidate(nameof(CloudConnectionName));
            }
        }

        public bool Connected
        {
            get => GetValue<bool>(nameof(Connected));
            set
            {
                SetValue(value, nameof(Connected));
                // Both of these properties read Connected, so bindings on them are told to refresh
                // as well.
                RaisePropertyChanged(nameof(IsConfigured));
                RaisePropertyChanged(nameof(ConnectionStatus));
            }
        }

        public string? PublicKey1
        {
            get => GetValue<string>(nameof(PublicKey1));
            set => SetValue(value, nameof(PublicKey1));
        }

        public string? PublicKey2
        {
            get => GetValue<string>(nameof(PublicKey2));
            set => SetValue(value, nameof(PublicKey2));
        }

        public string? CloudConnectionName
        {
            get => GetValue<string>(nameof(CloudConnectionName));
            set => SetValue(value, nameof(CloudConnectionName));
        }

        public string? CustomerId
        {
            get => GetValue<string>(nameof(CustomerId));
            set => SetValue(value, nameof(CustomerId));
        }

        public string? ConnectionId
        {
            get => GetValue<string>(nameof(ConnectionId));
            set => SetValue(value, nameof(ConnectionId));
        }

        public bool IsConfigured => GetValue<bool>(nameof(IsConfigured));

        /// <summary>
        /// This has three states: null while not configured, otherwise the Connected value;
        /// configured and disconnected gives false.
        /// </summary>
        public bool? ConnectionStatus => IsConfigured ? Connected : (bool?)null;


        public void ClearConnection()
        {
            UpdateConnection(new PublisherConnection());
        }

        internal void UpdateConnection(PublisherConnection publisherConnection)
        {
            PublicKey1 = publisherConnection.PublicKey1 ?? string.Empty;
            PublicKey2 = publisherConnection.PublicKey2 ?? string.Empty;
            CloudConnectionName = publisherConnection.CloudConnectionName ?? string.Empty;
            // Unlike the other strings, a null customer id is kept as null rather than made empty.
            CustomerId = publisherConnection.CustomerId;
            ConnectionId = publisherConnection.ConnectionId ?? string.Empty;
            // Connected is assigned last, so the notifications it raises for IsConfigured and
            // ConnectionStatus come after all other fields hold their new values.
            Connected = publisherConnection.Connected;
        }

        protected override IEnumerable<string> ValidateProperty(string propertyName)
        {
            if (propertyName == nameof(CloudConnectionName))
            {
                if (!IsCloudEnabled)
                    yield break;

                if (string.IsNullOrWhiteSpace(CloudConnectionName))
                {
                    yield return "Cloud Connection Name is required";
                    // Stopping here means a blank name reports one message, not the length or
                    // character messages as well.
                    yield break;
                }

                // This pattern matches any single character other than an ASCII letter, a digit, a
                // parenthesis, an underscore, a hyphen, a dot or a space.
                var badPattern = @"[^a-zA-Z0-9()_\-\. ]";

                // The length and character rules apply only while not connected, so the name of an
                // existing connection is accepted as it stands.
                if (CloudConnectionName!.Length < 2 && !Connected)
                {
                    yield return "Cloud Connection Name must be at least 2 characters";
                }

                if (CloudConnectionName!.Length > 250 && !Connected)
                {
                    yield return "Cloud Connection Name must not exceed 250 characters";
                }

                if (Regex.IsMatch(CloudConnectionName, badPattern) && !Connected)
                {
                    // Each offending character is listed once, in order of first appearance; for
                    // "ab#c#!" the message ends with "#;!".
                    var badChars = CloudConnectionName!.Where(c => Regex.IsMatch(c.ToString(), badPattern)).Distinct().ToList();

                    yield return $"Cloud Connection Name contains invalid character(s) {string.Join(";", badChars)}";
                }
            }
        }
    }
}
