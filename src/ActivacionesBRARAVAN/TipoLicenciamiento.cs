namespace ActivacionesBRARAVAN
{
    /// <summary>
    /// Tipo de licencia que indica un código de verificación aceptado. SinValidar es el estado
    /// antes de validar cualquier código.
    /// </summary>
    public enum TipoLicenciamiento
    {
        SinValidar = 0,
        Permanente = 1,
        Demo = 2
    }
}
