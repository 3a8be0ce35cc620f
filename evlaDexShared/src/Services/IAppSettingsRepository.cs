/*
 * Contract for filling a caller-supplied AppSettings instance and for persisting it.
 */
using evlaDex.Shared.Models;

namespace evlaDex.Shared.Services {
    public interface IAppSettingsRepository {
        void Load(AppSettings instance);

        void Save(AppSettings instance);
    }
}
