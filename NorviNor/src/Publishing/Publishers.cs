using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using TordeNia;
using velveren.Logger;
using static PelbeFen.Enums;

namespace NorviNor.Publishing
{
    public interface IWsusPublisher : IPublisher { }

    public interface IConfigMgrPublisher : IPublisher { }

    public interface IIntunePublisher : IPublisher { }

    /// <summary>
    /// Orders the packages of one target by the shared priority strategy, through a queue of its own.
    /// </summary>
    public abstract class PublisherBase : IPublisher
    {
        private readonly IPublishPriorityStrategy _strategy;
        private readonly Func<IPublishingQueue> _queueFactory;
        private long _sequence;

        protected PublisherBase(PublishingTarget target, FeatureFlags feature, IPublishPriorityStrategy strategy, Func<IPublishingQueue> queueFactory, ILoggerFactory loggerFactory)
        {
            Target = target;
            Feature = feature;
            _strategy = strategy;
            _queueFactory = queueFactory;
            Logger = loggerFactory?.CreateInstance(GetType().Name);
        }

        public PublishingTarget Target { get; }
        protected FeatureFlags Feature { get; }
        protected VelverenLogger Logger { get; }

        public virtual bool IsEnabled(PublishGate gate) => gate != null && gate.Allows(Feature);

        public IReadOnlyList<PublishWorkItem> BuildOrderedPlan(IEnumerable<Package> packages)
        {
            var queue = _queueFactory();
            queue.EnqueueRange((packages ?? Enumerable.Empty<Package>())
                .Where(package => package != null)
                .Select(package => new PublishWorkItem(package, _strategy.Evaluate(package), Interlocked.Increment(ref _sequence))));
            return queue.DrainInPriorityOrder();
        }
    }

    public sealed class WsusPublisher : PublisherBase, IWsusPublisher
    {
        private readonly IFeatureManagerService _featureManagerService;

        public WsusPublisher(IPublishPriorityStrategy strategy, Func<IPublishingQueue> queueFactory, ILoggerFactory loggerFactory, IFeatureManagerService featureManagerService)
            : base(PublishingTarget.Wsus, FeatureFlags.AllowWsusPublishing, strategy, queueFactory, loggerFactory)
        {
            _featureManagerService = featureManagerService;
        }
    }

    public sealed class ConfigMgrPublisher : PublisherBase, IConfigMgrPublisher
    {
        public ConfigMgrPublisher(IPublishPriorityStrategy strategy, Func<IPublishingQueue> queueFactory, ILoggerFactory loggerFactory)
            : base(PublishingTarget.ConfigMgr, FeatureFlags.AllowSccmPublishing, strategy, queueFactory, loggerFactory) { }
    }

    public sealed class IntunePublisher : PublisherBase, IIntunePublisher
    {
        public IntunePublisher(IPublishPriorityStrategy strategy, Func<IPublishingQueue> queueFactory, ILoggerFactory loggerFactory)
            : base(PublishingTarget.Intune, FeatureFlags.AllowIntunePublishing, strategy, queueFactory, loggerFactory) { }
    }

    public sealed class PublishingDispatcher : IPublishingDispatcher
    {
        private readonly IReadOnlyList<IPublisher> _publishers;
        private readonly VelverenLogger _logger;

        public PublishingDispatcher(IWsusPublisher wsus, IConfigMgrPublisher configMgr, IIntunePublisher intune, ILoggerFactory loggerFactory)
        {
            _publishers = new IPublisher[] { wsus, configMgr, intune };
            _logger = loggerFactory?.CreateInstance(nameof(PublishingDispatcher));
        }

        public IPublisher GetPublisher(PublishingTarget target) => _publishers.First(publisher => publisher.Target == target);

        public IReadOnlyList<PublishingTarget> GetEnabledTargets(PublishGate gate) =>
            _publishers.Where(publisher => publisher.IsEnabled(gate)).Select(publisher => publisher.Target).ToList();

        public List<Package> OrderForPublishing(PublishingTarget target, IEnumerable<Package> packages) =>
            GetPublisher(target).BuildOrderedPlan(packages).Select(item => item.Package).ToList();
    }
}
