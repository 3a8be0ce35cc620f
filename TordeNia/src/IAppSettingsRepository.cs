/*
 * Contract for loading values into an existing AppSettings instance and saving them back.
 */
namespace TordeNia {

    public interface IAppSettingsRepository {

        #region Public Methods

        void Load(AppSettings instance);

        void Save(AppSettings instance);

        #endregion Public Methods

    }

}
