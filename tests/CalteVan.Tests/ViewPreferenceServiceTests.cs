using System;
using System.Collections.Generic;
using AlroRex.Events;
using CalteVan.Services;
using Microsoft.Win32;
using TallaLin.Implementations;
using Xunit;

namespace CalteVan.Tests
{
    /// <summary>The settings program's view preferences, kept in the registry from one session to the next.</summary>
    public class ViewPreferenceServiceTests : IDisposable
    {
        private readonly string _key = @"SOFTWARE\CalteVanTests\" + Guid.NewGuid().ToString("N");

        public void Dispose()
        {
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(_key, false);
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(_key, false);
        }

        [Fact]
        public void A_view_preference_is_announced_and_read_back_by_the_next_session()
        {
            Microsoft.Win32.Registry.LocalMachine.CreateSubKey(_key).Dispose();
            var registry = new TallaLin.Implementations.Registry(_key);
            var events = new EventAggregator();
            var announced = new List<bool>();
            events.Subscribe<UseGridViewChangedEvent>(e => announced.Add(e.UseGridView));

            var session = new ViewPreferenceService(registry, events);
            Assert.False(session.UseGridView);
            Assert.True(session.UseGrouping);

            session.UseGridView = true;
            session.UseGridView = true;
            session.WelcomeNotificationPendingVersion = "5.4.1";

            Assert.Equal(new[] { true }, announced);
            var next = new ViewPreferenceService(registry, events);
            Assert.True(next.UseGridView);
            Assert.Equal("5.4.1", next.WelcomeNotificationPendingVersion);
        }
    }
}
