// Stand-in written for this project for the ConfigMgr SDK: the rules and expressions of the application model
// (Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules / .Expressions and
// Microsoft.ConfigurationManagement.DesiredConfigurationManagement.ExpressionOperators), as plain objects.
// Not the vendor's code.
using System.Collections.ObjectModel;
using Microsoft.ConfigurationManagement.DesiredConfigurationManagement.ExpressionOperators;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Expressions;

namespace Microsoft.ConfigurationManagement.DesiredConfigurationManagement.ExpressionOperators
{
    public enum ExpressionOperator
    {
        OneOf,
        NoneOf
    }
}

namespace Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules
{
    public enum NoncomplianceSeverity
    {
        None
    }

    public class LocalizableString
    {
        public LocalizableString(string text)
        {
            Text = text;
        }

        public string Text { get; }
    }

    public class Annotation
    {
        public Annotation(string displayName) : this(displayName, null, null, null)
        {
        }

        public Annotation(string displayName, string description) : this(displayName, description, null, null)
        {
        }

        public Annotation(string displayName, string description, string category, string resourceId)
        {
            DisplayName = new LocalizableString(displayName);
            Description = new LocalizableString(description);
            Category = category;
            ResourceId = resourceId;
        }

        public LocalizableString DisplayName { get; }

        public LocalizableString Description { get; }

        public string Category { get; }

        public string ResourceId { get; }
    }

    public class Rule
    {
        public Rule(string id, NoncomplianceSeverity severity, Annotation annotation, ExpressionBase expression)
        {
            Id = id;
            Severity = severity;
            Annotation = annotation;
            Expression = expression;
        }

        public string Id { get; }

        public NoncomplianceSeverity Severity { get; }

        public Annotation Annotation { get; }

        public ExpressionBase Expression { get; }
    }

    /// <summary>A rule on other deployment types: its expression holds the one intent it was made with.</summary>
    public class DeploymentTypeRule : Rule
    {
        public DeploymentTypeRule(NoncomplianceSeverity severity, Annotation annotation, DeploymentTypeIntentExpression intent)
            : base("DeploymentTypeRule_" + System.Guid.NewGuid().ToString("D"), severity, annotation, new DeploymentTypeExpression(intent))
        {
        }
    }
}

namespace Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Expressions
{
    public class CustomCollection<T> : Collection<T>
    {
    }

    public abstract class ExpressionBase
    {
    }

    public class RuleExpression
    {
        public RuleExpression(string ruleId) : this(ruleId, new string[0])
        {
        }

        public RuleExpression(string ruleId, string[] parameters)
        {
            RuleId = ruleId;
            Parameters = parameters;
        }

        public string RuleId { get; }

        public string[] Parameters { get; }
    }

    public class OperatingSystemExpression : ExpressionBase
    {
        public OperatingSystemExpression(ExpressionOperator op, CustomCollection<RuleExpression> operands)
        {
            Operator = op;
            Operands = operands;
        }

        public ExpressionOperator Operator { get; }

        public CustomCollection<RuleExpression> Operands { get; }
    }

    public class DeploymentTypeExpression : ExpressionBase
    {
        public DeploymentTypeExpression(DeploymentTypeIntentExpression intent)
        {
            Operands.Add(intent);
        }

        public CustomCollection<DeploymentTypeIntentExpression> Operands { get; } = new CustomCollection<DeploymentTypeIntentExpression>();
    }

    public enum DeploymentTypeDesiredState
    {
        Required,
        Prohibited
    }

    public class DeploymentTypeIntentExpression
    {
        public DeploymentTypeIntentExpression(string applicationAuthoringScopeId, string applicationLogicalName, int applicationVersion,
            string deploymentTypeAuthoringScopeId, string deploymentTypeLogicalName, int deploymentTypeVersion,
            DeploymentTypeDesiredState desiredState, bool enforceDesiredState)
        {
            ApplicationAuthoringScopeId = applicationAuthoringScopeId;
            ApplicationLogicalName = applicationLogicalName;
            ApplicationVersion = applicationVersion;
            DeploymentTypeAuthoringScopeId = deploymentTypeAuthoringScopeId;
            DeploymentTypeLogicalName = deploymentTypeLogicalName;
            DeploymentTypeVersion = deploymentTypeVersion;
            DesiredState = desiredState;
            EnforceDesiredState = enforceDesiredState;
        }

        public string ApplicationAuthoringScopeId { get; set; }

        public string ApplicationLogicalName { get; set; }

        public int ApplicationVersion { get; set; }

        public string DeploymentTypeAuthoringScopeId { get; set; }

        public string DeploymentTypeLogicalName { get; set; }

        public int DeploymentTypeVersion { get; set; }

        public DeploymentTypeDesiredState DesiredState { get; set; }

        public bool EnforceDesiredState { get; set; }
    }
}
