/*
 * Looks up localized text by key through the resource manager of BSH.Main.Properties.Resources.
 */
namespace Obtenex.BSH.Main {
    internal static class Translation { //Funktion einfacher aufrufbar machen
        public static string GetString(string key) {
            // global:: is needed because, inside Obtenex.BSH.Main, BSH.Main would resolve to
            // Obtenex.BSH.Main; the lookup returns null for unknown keys.
            return global::BSH.Main.Properties.Resources.ResourceManager.GetString(key);
        }
    }
}
