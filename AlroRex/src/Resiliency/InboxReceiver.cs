using System;
using Newtonsoft.Json;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Resiliency.Interfaces;
using AlroRex.Services.Interfaces;
using TordeNia.Resiliency;

namespace AlroRex.Resiliency
{
	/// <summary>
	/// Default <see cref="IInboxReceiver"/>.
	///
	/// Every essential event sender uses this single implementation, so an event from any
	/// of them is recorded the same way.
	/// </summary>
	public sealed class InboxReceiver : IInboxReceiver
	{
		private readonly IInboxRepository _inboxRepository;
		private readonly IInboxTelemetryService _telemetryService;
		private readonly VelverenLogger _logger;

		/// <param name="inboxRepository">Inbox the event is recorded in.</param>
		/// <param name="telemetryService">Per-topic counters.</param>
		public InboxReceiver(
			IInboxRepository inboxRepository,
			IInboxTelemetryService telemetryService,
			ILoggerFactory loggerFactory
		)
		{
			_inboxRepository = inboxRepository
				?? throw new ArgumentNullException(nameof(inboxRepository));
			_telemetryService = telemetryService
				?? throw new ArgumentNullException(nameof(telemetryService));
			_logger = loggerFactory?.CreateInstance(nameof(InboxReceiver));
		}

		/// <inheritdoc/>
		public bool Receive(string topic, string businessKey, object payload, string eventType = null)
		{
			// The topic is checked before serializing because it decides which processor claims
			// the record.
			if (String.IsNullOrWhiteSpace(topic))
			{
				throw new ArgumentException("An inbound event must name the topic that owns it.", nameof(topic));
			}

			if (payload == null)
			{
				throw new ArgumentNullException(nameof(payload));
			}

			// Without an explicit event type the payload's runtime class name is used, so renaming
			// that class changes which consumer receives new records.
			var resolvedEventType = String.IsNullOrWhiteSpace(eventType)
				? payload.GetType().Name
				: eventType;

			string payloadJson;
			try
			{
				payloadJson = JsonConvert.SerializeObject(payload);
			}
			catch (Exception ex)
			{
				_logger?.LogException(
					$"while serializing an inbound '{resolvedEventType}' event for topic '{topic}' (key '{businessKey}'). It has not been accepted",
					ex
				);
				_telemetryService.RecordRejected(topic);
				// Returning false tells the sender the event was not accepted, so the sender can
				// send it again.
				return false;
			}

			var record = new InboxRecord
			{
				Topic = topic,
				EventType = resolvedEventType,
				BusinessKey = businessKey,
				PayloadJson = payloadJson
			};

			// The repository decides whether an event is a duplicate, presumably by topic and
			// business key, since the receiver never compares records itself.
			var accepted = _inboxRepository.Accept(record);

			switch (accepted)
			{
				case InboxAcceptResult.Accepted:
					_telemetryService.RecordAccepted(topic);
					_logger?.LogInformation(
						$"Accepted inbound '{resolvedEventType}' event for topic '{topic}' (key '{businessKey}'). "
							+ "It is durably queued and will be processed independently of this connection."
					);
					return true;

				case InboxAcceptResult.Duplicate:
					_telemetryService.RecordDuplicate(topic);
					// Acknowledged, and specifically NOT a reason to process again: the
					// message is already recorded and will be worked once. This is what
					// makes a sender's redelivery safe.
					_logger?.LogDebug(
						$"Ignoring a re-sent '{resolvedEventType}' event for topic '{topic}' (key '{businessKey}') because it is already recorded. "
							+ "Acknowledging it so the sender can stop re-sending."
					);
					return true;

				// A resurrected record is acknowledged like an accepted one, but it is counted
				// separately and not logged.
				case InboxAcceptResult.Resurrected:
					_telemetryService.RecordResurrected(topic);
					return true;

				case InboxAcceptResult.Failed:
				// Unknown results are declined like Failed, so the sender keeps the event
				// instead of losing it.
				default:
					_telemetryService.RecordRejected(topic);
					_logger?.LogWarning(
						$"Could not durably record an inbound '{resolvedEventType}' event for topic '{topic}' (key '{businessKey}'). "
							+ "Declining it so the sender retains it and can re-send."
					);
					return false;
			}
		}
	}
}
